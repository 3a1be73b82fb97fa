' Builds in-app notifications for a sales delivery note and copies an element's header notes onto
' that note. The notification methods read a language label dictionary and build an HTML body from
' label templates. When a label is missing they fall back to the raw key or plain text. They send
' one notification to each user in a comma-separated parameter, and a Boolean parameter decides
' whether email goes too. Of the three note-copy overloads, one opens its own connection and
' transaction and commits or rolls back. Another runs without a transaction, and both hand the
' work to the third. Every method catches exceptions, logs them with the current user and returns
' False instead of throwing.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

    ''' <summary>
    ''' inserisce una notifica 
    ''' </summary>
    Public Function InserisciNotificaNegativi(ByRef DBDataRead As System.Data.Odbc.OdbcConnection, _
                                              ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                              ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                              ListaNegativi As Hashtable, _
                                              ObjDDT As TestataDDTVendita, _
                                              ListaParametri As Generic.Dictionary(Of String, String)) As Boolean
        ' Any failure is logged and turned into a False result. This includes a malformed entry,
        ' an unparsable flag or a rejected insert.
        Try
            Dim ListaLabels As Generic.Dictionary(Of String, String)
            ListaLabels = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneDDTVendita\Dictionary", "application")

            Dim objFPW As New FunzioniPegasoWeb(Login)
            Dim objFPRO As New FunzioniProdotti(Login)
            ' Cache of quality-control parameters keyed by product code.
            Dim hshProdotti As New Hashtable

            Dim ParametriControlloQualita As New FunzioniProdotti.ParametriControlloQualita
            Dim CodiceProdotto As String = ""
            Dim CodiceMag As String = ""
            Dim NumeroLotto As String = ""
            Dim QtaDispPAR As Decimal = 0
            Dim QtaPrelPAR As Decimal = 0

            Dim strSegnalazione As String = ""
            Dim SendMailNegativiDDT As FunzioniPegasoWeb.SendMail = FunzioniPegasoWeb.SendMail.NonInviare
            ' Boolean.Parse throws on any value other than True or False (case-insensitive), which
            ' makes the method return False. If the key is missing, email stays off.
            If ListaParametri.ContainsKey("NEGATIVIDDT_INVIAMAIL") AndAlso Boolean.Parse(ListaParametri("NEGATIVIDDT_INVIAMAIL")) Then SendMailNegativiDDT = FunzioniPegasoWeb.SendMail.DaInviare

            Dim strTitolo As String = ""
            Dim strTestoHTML As String = ""

            ' Labels are looked up by key. When a key is absent, the title falls back to the key
            ' name and the header falls back to the bare delivery note number.
            If ListaLabels.ContainsKey("titolonotificanegativi") Then
                strTitolo = ListaLabels("titolonotificanegativi")
            Else
                strTitolo = "titolonotificanegativi"
            End If

            If ListaLabels.ContainsKey("intestatazionenotificanegativi") Then
                strTestoHTML = ListaLabels("intestatazionenotificanegativi").Replace("%NUMERODDT%", ObjDDT.NumeroDDT)
            Else
                strTestoHTML = ObjDDT.NumeroDDT
            End If
            strTestoHTML &= "<BR><BR>"

            ' Each value must hold at least six semicolon-separated fields: product, warehouse,
            ' lot, available quantity, picked quantity and a warning label key. Fewer fields raise
            ' an index error. Keys are ignored, and Hashtable enumeration order is not guaranteed,
            ' so rows may not appear in insertion order.
            For Each dChiave As DictionaryEntry In ListaNegativi

                QtaDispPAR = 0
                QtaPrelPAR = 0

                ' Example: "P01;MAG1;L23;5;8;k" gives product P01, warehouse MAG1, lot L23,
                ' available 5, picked 8 and warning key k.
                CodiceProdotto = CStr(dChiave.Value).Split(";")(0)
                CodiceMag = CStr(dChiave.Value).Split(";")(1)
                NumeroLotto = CStr(dChiave.Value).Split(";")(2)
                ' Quantities are parsed with the current culture. Text that does not parse aborts
                ' the whole notification, and the message includes the offending text.
                If Not Decimal.TryParse(CStr(dChiave.Value).Split(";")(3), QtaDispPAR) Then Throw New Exception("er_ParseDecial_QTADISP_" & CStr(dChiave.Value).Split(";")(3))
                If Not Decimal.TryParse(CStr(dChiave.Value).Split(";")(4), QtaPrelPAR) Then Throw New Exception("er_ParseDecial_QTAPREL_" & CStr(dChiave.Value).Split(";")(4))
                ' Math.Round on a Decimal rounds half to even, so 2.345 becomes 2.34 and 2.355
                ' becomes 2.36.
                QtaDispPAR = Math.Round(QtaDispPAR, 2)
                QtaPrelPAR = Math.Round(QtaPrelPAR, 2)

                ' The warning type is shown through its label when the dictionary has one,
                ' otherwise as the raw sixth field.
                If ListaLabels.ContainsKey(CStr(dChiave.Value).Split(";")(5)) Then strSegnalazione = ListaLabels(CStr(dChiave.Value).Split(";")(5)) Else strSegnalazione = CStr(dChiave.Value).Split(";")(5)

                ' The first entry for a product reads its parameters through DBDataRead. Later
                ' entries for the same product reuse the cached value instead of querying again.
                If hshProdotti.ContainsKey(CodiceProdotto) Then
                    ParametriControlloQualita = hshProdotti.Item(CodiceProdotto)
                Else
                    ParametriControlloQualita = objFPRO.RecuperaParametriControlloQualitaDaCodiceProdotto(DBDataRead, CodiceProdotto)
                    hshProdotti.Add(CodiceProdotto, ParametriControlloQualita)
                End If

                ' A blank or missing lot selects the template without a lot placeholder. The plain
                ' fallback shows picked over available, so the example row becomes "P01 - MAG1 -
                ' L23 - 8/5".
                If (NumeroLotto & "").Trim() <> "" Then
                    If ListaLabels.ContainsKey("riganotificanegativilotti") Then
                        ' The Decimal quantities are converted to strings with current-culture
                        ' formatting when they are passed to Replace.
                        strTestoHTML = strTestoHTML & ListaLabels("riganotificanegativilotti").Replace("%CODICEPRODOTTO%", CodiceProdotto).Replace("%MAGAZZINO%", CodiceMag).Replace("%NUMEROLOTTO%", NumeroLotto).Replace("%QTADISP%", QtaDispPAR).Replace("%QTAPRE%", QtaPrelPAR).Replace("%TIPOSEGNALAZIONE%", strSegnalazione)
                    Else
                        strTestoHTML = strTestoHTML & CodiceProdotto & " - " & CodiceMag & " - " & NumeroLotto & " - " & QtaPrelPAR & "/" & QtaDispPAR
                    End If
                Else
                    If ListaLabels.ContainsKey("riganotificanegativinolotti") Then
                        strTestoHTML = strTestoHTML & ListaLabels("riganotificanegativinolotti").Replace("%CODICEPRODOTTO%", CodiceProdotto).Replace("%MAGAZZINO%", CodiceMag).Replace("%QTADISP%", QtaDispPAR).Replace("%QTAPRE%", QtaPrelPAR).Replace("%TIPOSEGNALAZIONE%", strSegnalazione)
                    Else
                        strTestoHTML = strTestoHTML & CodiceProdotto & " - " & CodiceMag & " - " & QtaPrelPAR & "/" & QtaDispPAR
                    End If
                End If
                ' Every row ends with a single break, so rows appear one per line below the
                ' header's double break.
                strTestoHTML = strTestoHTML & "<BR>"
            Next

            ' If the recipient parameter is missing or blank, the body is still built but nothing
            ' is sent, and the method returns True.
            If ListaParametri.ContainsKey("UTENTINOTIFICANEGATIVI") AndAlso (ListaParametri.Item("UTENTINOTIFICANEGATIVI") & "").Trim() <> "" Then
                ' Entries are not trimmed, so "a, b" passes " b" with its leading space.
                For Each UtenteNotifica As String In ListaParametri.Item("UTENTINOTIFICANEGATIVI").Split(",")
                    ' Each recipient gets a separate notification tied to the delivery note key,
                    ' with an empty link argument. A result of zero or less stops the remaining
                    ' recipients and makes the method return False.
                    If objFPW.InserisciNotifica(strTitolo, strTestoHTML, UtenteNotifica, Date.Now, CStr(ObjDDT.Chiave), Login.ApplicazioneDelTab, "", SendMailNegativiDDT, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then Throw New Exception("er_InserisciNotifica_negativo")
                Next
            End If
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' inserisce una notifica 
    ''' </summary>
    Public Function InserisciNotificaEvasioniParziali(ByRef DBDataRead As System.Data.Odbc.OdbcConnection, _
                                                      ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                      ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                      ListaEvasioniParziali As ArrayList, _
                                                      ObjDDT As TestataDDTVendita, _
                                                      ListaParametri As Generic.Dictionary(Of String, String)) As Boolean
        Try
            Dim ListaLabels As Generic.Dictionary(Of String, String)
            ListaLabels = Utility.GetDictionary(Login.Lingua, Login.RootPath & "\PWNET\Applications\GestioneDDTVendita\Dictionary", "application")

            Dim objFPW As New FunzioniPegasoWeb(Login)
            Dim objFOV As New FunzioniOrdiniVendita(Login)
            Dim objFPRO As New FunzioniProdotti(Login)

            Dim SendMailEvasioniParziali As FunzioniPegasoWeb.SendMail = FunzioniPegasoWeb.SendMail.NonInviare
            ' Works the same way as the negatives email switch, but under a different parameter
            ' key.
            If ListaParametri.ContainsKey("INVIAMAILEVASIONIPARZIALI") AndAlso Boolean.Parse(ListaParametri("INVIAMAILEVASIONIPARZIALI")) Then SendMailEvasioniParziali = FunzioniPegasoWeb.SendMail.DaInviare

            Dim strTitolo As String = ""
            Dim strTestoHTML As String = ""

            If ListaLabels.ContainsKey("titolonotificaevasioniparziali") Then
                strTitolo = ListaLabels("titolonotificaevasioniparziali")
            Else
                strTitolo = "titolonotificaevasioniparziali"
            End If

            If ListaLabels.ContainsKey("intestatazionenotificaevasioniparziali") Then
                strTestoHTML = ListaLabels("intestatazionenotificaevasioniparziali").Replace("%NUMERODDT%", ObjDDT.NumeroDDT)
            Else
                strTestoHTML = ObjDDT.NumeroDDT
            End If
            strTestoHTML &= "<BR><BR>"

            ' Rows from all orders are gathered here. If this stays empty, no notification is
            ' sent, so a delivery note whose orders are all fully delivered produces nothing.
            Dim strRigheEvasioneParziale As String = ""
            Dim ChiaveOrd As String
            ' Each entry is used as an order key. It must be numeric because CInt converts it for
            ' the row query.
            For Each ChiaveOrd In ListaEvasioniParziali
                Dim objOV As FunzioniOrdiniVendita.TestataOrdineVendita = objFOV.RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveOrd)
                ' A header key of zero or less aborts the whole method with False.
                If objOV.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita")
                ' Rows are limited to the two row types passed as a comma-separated list of their
                ' numeric values. The rows are read on the caller's connection and transaction.
                For Each objRigaOrd As FunzioniOrdiniVendita.RigaOrdine In objFOV.RecuperaRigheOrdineVendita(DBData, _
                                                                                                             DBDataTran, CInt(ChiaveOrd), "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, CStr(FunzioniOrdiniVendita.TipoRiga.Codice) & "," & CStr(FunzioniOrdiniVendita.TipoRiga.CicloAttivo), "", "", "", 0, 0)
                    ' Only rows whose delivery progress is not started or partial are reported,
                    ' and every other row is skipped.
                    If objRigaOrd.AvanzamentoBollettazione = FunzioniOrdiniVendita.Avanzamento.NonIniziata OrElse _
                       objRigaOrd.AvanzamentoBollettazione = FunzioniOrdiniVendita.Avanzamento.Parziale Then
                        ' The separator goes before every row except the first, so the list never
                        ' ends with a separator.
                        If strRigheEvasioneParziale.Length > 0 Then
                            strRigheEvasioneParziale &= ";<br>"
                        End If

                        Dim strProdotto As String
                        ' Coded rows show the code plus the description looked up in the same
                        ' transaction. Other rows show the description stored on the order row.
                        If objRigaOrd.TipoRiga = TipoRigaCicloAttivo.Codice Then
                            strProdotto = objRigaOrd.Prodotto & " - " & objFPRO.RecuperaDescrizioneProdotto(DBData, DBDataTran, objRigaOrd.Prodotto, "", FunzioniProdotti.TipoDesc.CicloAttivo)
                        Else
                            strProdotto = objRigaOrd.DescrizioneProdotto
                        End If

                        ' Not-started and partial rows use different templates, each replacing
                        ' %PRODOTTO% and %ORDINE%. Without a label, the key text itself appears in
                        ' the row.
                        If objRigaOrd.AvanzamentoBollettazione = FunzioniOrdiniVendita.Avanzamento.NonIniziata Then
                            If ListaLabels.ContainsKey("riganotificaevasioniparzialinoniniziato") Then
                                strRigheEvasioneParziale &= ListaLabels("riganotificaevasioniparzialinoniniziato").Replace("%PRODOTTO%", strProdotto).Replace("%ORDINE%", objOV.NumeroOrdine)
                            Else
                                strRigheEvasioneParziale &= " - riganotificaevasioniparzialinoniniziato " & strProdotto & " - " & objOV.NumeroOrdine
                            End If

                        ElseIf objRigaOrd.AvanzamentoBollettazione = FunzioniOrdiniVendita.Avanzamento.Parziale Then
                            If ListaLabels.ContainsKey("riganotificaevasioniparzialiparziale") Then
                                strRigheEvasioneParziale &= ListaLabels("riganotificaevasioniparzialiparziale").Replace("%PRODOTTO%", strProdotto).Replace("%ORDINE%", objOV.NumeroOrdine)
                            Else
                                strRigheEvasioneParziale &= " - riganotificaevasioniparzialiparziale " & strProdotto & " - " & objOV.NumeroOrdine
                            End If
                        End If

                    End If
                Next
            Next

            ' The body sent is the header followed by the collected rows.
            If strRigheEvasioneParziale.Length > 0 Then
                If ListaParametri.ContainsKey("UTENTINOTIFICAEVASIONIPARZIALI") AndAlso _
                   (ListaParametri.Item("UTENTINOTIFICAEVASIONIPARZIALI") & "").Trim() <> "" Then
                    For Each UtenteNotifica As String In ListaParametri.Item("UTENTINOTIFICAEVASIONIPARZIALI").Split(",")
                        ' This call differs from the negatives notification by passing a link
                        ' query string. It points to page 6 of the delivery note application and
                        ' carries the delivery note key. Failure for any recipient aborts with
                        ' False.
                        If objFPW.InserisciNotifica(strTitolo, strTestoHTML & strRigheEvasioneParziale, UtenteNotifica, Date.Now, CStr(ObjDDT.Chiave), Login.ApplicazioneDelTab, "app=GestioneDDTVendita&page=6&chiaveddt=" & ObjDDT.Chiave, SendMailEvasioniParziali, FunzioniPegasoWeb.TipoNotifica.Generica, False, False) <= 0 Then Throw New Exception("er_InserisciNotifica_evasioniparziali")
                    Next
                End If
            End If

            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection from the company connection string and wraps the transactional
    ''' overload in a new transaction. A False result is rethrown as an exception, so the catch
    ''' rolls everything back. Success commits.
    ''' </summary>
    Overloads Function InserisciNoteTestataDaElemento(ChiaveDDT As Integer, Elemento As String, StrChiaviOrdVen As String, StrChiaviAllVen As String) As Boolean
        Dim DBData As New System.Data.Odbc.OdbcConnection
        Dim DBDataTran As System.Data.Odbc.OdbcTransaction = Nothing

        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            DBDataTran = DBData.BeginTransaction()

            If Not InserisciNoteTestataDaElemento(DBData, DBDataTran, ChiaveDDT, Elemento, StrChiaviOrdVen, StrChiaviAllVen) Then
                Throw New Exception("er_InserisciNoteTestataDaElemento_" & Elemento)
            End If

            DBDataTran.Commit()
            DBData.Close()
            Return True

        Catch ex As Exception
            ' The rollback runs only if BeginTransaction succeeded. If Open failed, the
            ' transaction is still Nothing.
            If DBDataTran IsNot Nothing Then DBDataTran.Rollback()
            Utility.LogRecord(ex, Login.Utente)
            Return False
        Finally
            ' Closes the connection on error paths. After a successful commit it is already
            ' closed, so this does nothing.
            If DBData.State <> ConnectionState.Closed Then DBData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's connection outside any transaction by passing Nothing to the working
    ''' overload, which already logs and reports its own failures.
    ''' </summary>
    Overloads Function InserisciNoteTestataDaElemento(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                      ChiaveDDT As Integer, _
                                                      Elemento As String, _
                                                      StrChiaviOrdVen As String, _
                                                      StrChiaviAllVen As String) As Boolean
        Try

            Return InserisciNoteTestataDaElemento(DBData, Nothing, ChiaveDDT, Elemento, StrChiaviOrdVen, StrChiaviAllVen)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

    Overloads Function InserisciNoteTestataDaElemento(ByRef DBData As System.Data.Odbc.OdbcConnection, _
                                                      ByRef DBDataTran As System.Data.Odbc.OdbcTransaction, _
                                                      ChiaveDDT As Integer, _
                                                      Elemento As String, _
                                                      StrChiaviOrdVen As String, _
                                                      StrChiaviAllVen As String) As Boolean
        Try
            Dim Parameters As Generic.Dictionary(Of String, String) = Utility.GetParameters("GestioneDDTVendita", "", True)

            Dim sSql As String = ""
            Dim oCmd As System.Data.Odbc.OdbcCommand = Nothing
            Dim oRduCmd As System.Data.Odbc.OdbcDataReader = Nothing
            Dim StrSelect As String = ""

            Dim ListaFiltri As New Specialized.StringCollection()
            If StrSelect <> "" Then ListaFiltri.Add("CHIAVE NOT IN (" & StrSelect & ")")
            ' Only notes whose topic is empty or 'SO' are fetched.
            ListaFiltri.Add("ARGOMENTONOTA IN ('','SO')")

            Dim objFEL As New FunzioniElementi(Login)
            ' All notes of the element are requested in text-box form, filtered by the list above,
            ' on the given connection and transaction.
            Dim ListaNotes As ArrayList = objFEL.RecuperaNote(DBData, DBDataTran, Elemento, FunzioniCommenti.NoteDaRecuperare.Tutte, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, ListaFiltri)

            ' With no notes, the method skips straight to returning True.
            If ListaNotes.Count > 0 Then
                For Each Nota As FunzioniCommenti.Nota In ListaNotes
                    ' A note qualifies only when its RIPORTADDTVEN field reads true and its
                    ' RIPORTAORDVEN and RIPORTAALLVEN fields read false.
                    If CBool(Nota.CampiCodice("RIPORTADDTVEN")) AndAlso CBool(Not Nota.CampiCodice("RIPORTAORDVEN")) AndAlso CBool(Not Nota.CampiCodice("RIPORTAALLVEN")) Then
                        ' The copied note keeps the commercial type if it has one. Otherwise it is
                        ' marked as carried over from the element.
                        Dim tipoNotaRiga As FunzioniCommenti.TipoNota = FunzioniCommenti.TipoNota.RiportataDaElemento
                        If (Nota.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.Commerciale) Then tipoNotaRiga = FunzioniCommenti.TipoNota.Commerciale
                        ' TIPIDOCUMENTO must be non-blank and contain DDTVENDITA or
                        ' DOCTRASPORTATORE as a substring. Example: "DDTVENDITA,FATTURAVENDITA"
                        ' qualifies and sets only the invoice propagation flag.
                        If (Nota.CampiCodice("TIPIDOCUMENTO") & "").trim() <> "" AndAlso _
                           (Nota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DDTVENDITA") <> -1 OrElse _
                            Nota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DOCTRASPORTATORE") <> -1) Then
                            ' The three flags come from substring checks on the same field and are
                            ' passed to the header insert. DOCTRASPORTATORE both qualifies the
                            ' note and sets its own flag.
                            Dim PropagaPackinglistSuFattura As Boolean = False
                            If (Nota.CampiCodice("TIPIDOCUMENTO") & "").trim() <> "" AndAlso _
                                Nota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("PACKINGLIST") <> -1 Then PropagaPackinglistSuFattura = True
                            Dim PropagaFatturaVenditaSuFattura As Boolean = False
                            If (Nota.CampiCodice("TIPIDOCUMENTO") & "").trim() <> "" AndAlso _
                                Nota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("FATTURAVENDITA") <> -1 Then PropagaFatturaVenditaSuFattura = True
                            Dim PropagaDocTrasportatorekSuFattura As Boolean = False
                            If (Nota.CampiCodice("TIPIDOCUMENTO") & "").trim() <> "" AndAlso _
                                Nota.CampiCodice("TIPIDOCUMENTO").ToString.IndexOf("DOCTRASPORTATORE") <> -1 Then PropagaDocTrasportatorekSuFattura = True

                            ' The note is inserted at the FONDO position with its topic, expiry
                            ' date, type and source note key. Any failed insert aborts with False,
                            ' so the self-contained overload rolls back every note inserted before
                            ' it.
                            If Not InserisciNotaTestataDDTVendita(DBData, DBDataTran, ChiaveDDT, Nota.pa, "FONDO", True, Nota.CampiCodice("ARGOMENTONOTA"), Nota.CampiCodice("DATASCADENZA"), tipoNotaRiga, Nota.Chiave, PropagaPackinglistSuFattura, PropagaFatturaVenditaSuFattura, PropagaDocTrasportatorekSuFattura) Then Throw New Exception("er_InserisciNotaTestataOrdineVendita")
                        End If
                    End If
                Next
            End If

            ' Also returns True when no note qualifies.
            Return True

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return False
        End Try
    End Function

End Class
