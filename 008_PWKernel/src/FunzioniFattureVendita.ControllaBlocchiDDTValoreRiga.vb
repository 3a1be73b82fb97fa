' Checks sales invoices before they are built or changed. ControllaBlocchi_DDTinFattura gathers
' the rows the invoice will hold from in-transit rows, saved invoice rows, DDT rows and order
' rows. It sorts their DDT and order keys, asks FunzioniPegasoWeb.ControllaBloccoMov about each
' key, and files one ResultBlk into the caller's HashControlli table under a key chosen from the
' result text. The ControllaBlocchi_ValoreRiga overloads scan the rows picked by the Azione string
' for priced rows whose Prezzo is zero, and return a message code together with the product. The
' shorter overloads of it and of RecuperaDDTAssociateAFattura supply a connection and a Nothing
' transaction, log failures through Utility.LogRecord and turn them into an error code or Nothing.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Partial Public Class FunzioniFattureVendita

    ''' <summary>
    ''' Adds the DDT/order block check to HashControlli. HashControlli must already hold a Hashtable
    ''' under BloccoBloccantePreventivo, BloccoBloccante and BloccoAvvertimento. A missing one reads
    ''' as Nothing and makes the Add further down throw, which sends control to the Catch. Elimina
    ''' models removing the DDT ChiaveTestataDDT from invoice ChiaveTestata: its invoice rows are
    ''' dropped and its DDT rows are not loaded.
    ''' </summary>
    Public Sub ControllaBlocchi_DDTinFattura(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction, ByRef HashControlli As Hashtable,
                                             ByVal PosizioneRighe As FunzioniFattureVendita.PosizioneRiga, ByVal ListaChiaviRigheDDT As String, ByVal ListaChiaviRigheOrdini As String,
                                             ByVal ChiaveTestataDDT As Integer, ByVal Elemento As String, ByVal Causale As String, ByVal ChiaveTestata As Integer,
                                             ByVal Elimina As Boolean)
        Try
            Dim AziendaStaff As New FunzioniPegasoWeb(Login)
            Dim FunzioniDDT As New FunzioniDDTVendita(Login)
            Dim FunzioniOrdini As New FunzioniOrdiniVendita(Login)
            ' These are the same table instances the caller holds, so the Add calls below change
            ' the caller's tables directly.
            Dim HashErr As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.BloccoBloccantePreventivo)
            Dim HashErrBlocc As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.BloccoBloccante)
            Dim HashErrBloccAvv As Hashtable = HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.BloccoAvvertimento)
            Dim [Err] As New ResultBlk
            ' HashChiaviOrdBlocc collects order keys reached through a DDT row. HashChiaviOrd
            ' collects order keys that still need their own order check.
            Dim HashChiaviOrdBlocc As New HashSet(Of Integer)
            Dim HashChiaviOrd As New HashSet(Of Integer)
            ' Despite its name, KOrd collects DDT keys. Each one is checked against the DDT block
            ' rules further down.
            Dim KOrd As New HashSet(Of Integer)
            Dim ElencoRighe As New ArrayList
            ' In-transit rows are read only when both Elemento and Causale are non-empty. Every
            ' loader below throws when it returns Nothing, so a failed read aborts the whole check
            ' through the Catch instead of checking a partial row set.
            If Elemento.IsNotEmpty AndAlso Causale.IsNotEmpty Then
                Dim RigheFattInTransito As ArrayList = RecuperaRigheFattureVenditaInTransito(DBData, DBDataTran, Elemento, Causale, False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")
                If RigheFattInTransito Is Nothing Then
                    Throw New Exception("er_RecuperaRigheFattureVenditaInTransito" & " " & Elemento & " " & Causale)
                End If
                ElencoRighe.AddRange(RigheFattInTransito)
            End If
            If ChiaveTestata > 0 Then
                Dim RigheFatt As ArrayList = RecuperaRigheFatturaVendita(DBData, DBDataTran, ChiaveTestata, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
                If RigheFatt Is Nothing Then
                    Throw New Exception("er_RecuperaRigheFatturaVendita" & " " & ChiaveTestata)
                End If
                If Elimina Then
                    For Each Riga As RigaFattura In RigheFatt
                        If Riga.ChiaveDDT <> ChiaveTestataDDT Then
                            ElencoRighe.Add(Riga)
                        End If
                    Next
                Else
                    ElencoRighe.AddRange(RigheFatt)
                End If
            End If
            If ListaChiaviRigheDDT.IsNotEmpty Then
                ' The accepted row types are passed as one comma-joined string built from the DDT
                ' and Omaggio values of TipoRigaCicloPassivo.
                Dim RigheDDT As ArrayList = FunzioniDDT.RecuperaRigheDDTVenditaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRigheDDT, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, TelnoVan.TelnoVan.TipoRigaCicloPassivo.DDT & "," &
                                                                                             TelnoVan.TelnoVan.TipoRigaCicloPassivo.Omaggio)
                If RigheDDT Is Nothing Then
                    Throw New Exception("er_RecuperaRigheDDTVenditaDaChiaviRighe" & " " & ListaChiaviRigheDDT)
                End If
                ElencoRighe.AddRange(RigheDDT)
            End If
            If Not Elimina AndAlso ChiaveTestataDDT > 0 Then
                Dim RigheDDT As ArrayList = FunzioniDDT.RecuperaRigheDDTVendita(DBData, DBDataTran, ChiaveTestataDDT, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, "")
                If RigheDDT Is Nothing Then
                    Throw New Exception("er_RecuperaRigheDDTVendita" & " " & ChiaveTestataDDT)
                End If
                ElencoRighe.AddRange(RigheDDT)
            End If
            If ListaChiaviRigheOrdini.IsNotEmpty Then
                Dim RigheOrd As ArrayList = FunzioniOrdini.RecuperaRigheOrdineVenditaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRigheOrdini, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, "")
                If RigheOrd Is Nothing Then
                    Throw New Exception("er_RecuperaRigheOrdineVenditaDaChiaviRighe" & " " & ListaChiaviRigheOrdini)
                End If
                ElencoRighe.AddRange(RigheOrd)
            End If
            ' Classifies each collected row by its exact runtime type. Example: a DDT row with
            ' ChiaveDDT 5 and ChiaveOrdine 9, followed by order rows for orders 9 and 12, gives
            ' KOrd {5}, HashChiaviOrdBlocc {9} and HashChiaviOrd {12}. Order 9 is then covered by
            ' DDT 5 rather than checked on its own.
            For Each riga As Object In ElencoRighe
                Select Case riga.GetType()
                    Case GetType(FunzioniFattureVendita.RigaFatturaInTransito), GetType(FunzioniFattureVendita.RigaFattura)
                        Dim ChiaveDDT As Integer = 0
                        Dim ChiaveOrd As Integer = 0
                        If riga.GetType() = GetType(RigaFatturaInTransito) Then
                            ChiaveDDT = CType(riga, RigaFatturaInTransito).ChiaveDDT
                            ChiaveOrd = CType(riga, RigaFatturaInTransito).ChiaveOrdine
                        Else
                            ChiaveDDT = CType(riga, RigaFattura).ChiaveDDT
                            ChiaveOrd = CType(riga, RigaFattura).ChiaveOrdine
                        End If
                        If ChiaveDDT > 0 Then
                            If Not KOrd.Contains(ChiaveDDT) Then
                                KOrd.Add(ChiaveDDT)
                            End If
                            ' An order first met through a DDT moves from HashChiaviOrd to
                            ' HashChiaviOrdBlocc, so it is not also checked as a standalone order.
                            If ChiaveOrd > 0 AndAlso Not HashChiaviOrdBlocc.Contains(ChiaveOrd) Then
                                HashChiaviOrdBlocc.Add(ChiaveOrd)
                                If HashChiaviOrd.Contains(ChiaveOrd) Then
                                    HashChiaviOrd.Remove(ChiaveOrd)
                                End If
                            End If
                        Else
                            If ChiaveOrd > 0 Then
                                If Not HashChiaviOrd.Contains(ChiaveOrd) Then
                                    HashChiaviOrd.Add(ChiaveOrd)
                                End If
                            End If
                        End If
                    Case GetType(FunzioniDDTVendita.RigaDDT)
                        Dim Rigaddt As FunzioniDDTVendita.RigaDDT = CType(riga, FunzioniDDTVendita.RigaDDT)
                        If Not KOrd.Contains(Rigaddt.ChiaveDDT) Then
                            KOrd.Add(Rigaddt.ChiaveDDT)
                        End If
                        If Rigaddt.ChiaveOrdine > 0 AndAlso Not HashChiaviOrdBlocc.Contains(Rigaddt.ChiaveOrdine) Then
                            HashChiaviOrdBlocc.Add(Rigaddt.ChiaveOrdine)
                            If HashChiaviOrd.Contains(Rigaddt.ChiaveOrdine) Then
                                HashChiaviOrd.Remove(Rigaddt.ChiaveOrdine)
                            End If
                        End If
                    Case GetType(FunzioniOrdiniVendita.RigaOrdine)
                        Dim RigaOrd As FunzioniOrdiniVendita.RigaOrdine = CType(riga, FunzioniOrdiniVendita.RigaOrdine)
                        ' An order row adds its order only when no DDT row seen earlier has
                        ' claimed that order.
                        If RigaOrd.ChiaveOrdine > 0 AndAlso Not HashChiaviOrdBlocc.Contains(RigaOrd.ChiaveOrdine) Then
                            If Not HashChiaviOrd.Contains(RigaOrd.ChiaveOrdine) Then
                                HashChiaviOrd.Add(RigaOrd.ChiaveOrdine)
                            End If
                        End If
                End Select
            Next
            ' ListaErr keeps only the latest non-empty result. ParametriErr gathers one parameter
            ' per "ba_" result, each followed by a comma.
            Dim ListaErr As String = ""
            Dim ParametriErr As String = ""
            For Each Key As Integer In KOrd
                Dim ParametroErr As String = ""
                Dim Risultato As String = AziendaStaff.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.DDTVendita, FunzioniPegasoWeb.BloccoMov_Funzione.FatturaVendita, Key, ParametroErr)
                ' A result counts only when there is more than one DDT or at least one standalone
                ' order. Example: with KOrd {5} and HashChiaviOrd empty, any result for DDT 5 is
                ' ignored. With KOrd {5, 7}, it is recorded.
                If Risultato.IsNotEmpty AndAlso (KOrd.Count > 1 OrElse HashChiaviOrd.Count > 0) Then
                    ListaErr = Risultato
                    ' A "be_" result replaces the gathered parameters with its own parameter and
                    ' stops the DDT loop. Later DDTs are then not checked.
                    If Risultato.Contains("be_") Then
                        ParametriErr = ParametroErr
                        Exit For
                    End If
                    If Risultato.Contains("ba_") Then
                        ParametriErr = ParametriErr & ParametroErr & ","
                    End If
                End If
            Next
            ' Standalone orders are checked only when no DDT result was recorded, or when the last
            ' recorded one contains "ba_". A "be_" result from the DDTs skips them entirely.
            If ListaErr.IsEmpty OrElse ListaErr.Contains("ba_") Then
                For Each Key As Integer In HashChiaviOrd
                    Dim ParametroErr As String = ""
                    Dim Risultato As String = AziendaStaff.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.OrdineVendita, FunzioniPegasoWeb.BloccoMov_Funzione.FatturaVendita, Key, ParametroErr)
                    ' Same counting rule as the DDT loop, seen from the order side: with
                    ' HashChiaviOrd {12} and KOrd empty, a lone order's result is ignored.
                    If Risultato.IsNotEmpty AndAlso (KOrd.Count > 0 OrElse HashChiaviOrd.Count > 1) Then
                        ListaErr = Risultato
                        If Risultato.Contains("be_") Then
                            ParametriErr = ParametroErr
                            Exit For
                        End If
                        If Risultato.Contains("ba_") Then
                            ParametriErr = ParametriErr & ParametroErr & ","
                        End If
                    End If
                Next
            End If
            If ListaErr.IsNotEmpty Then
                ' The trailing comma is trimmed and the separators are widened. Example: "3,8,"
                ' becomes "3,8" and then "3, 8". When nothing was recorded, Err keeps the values
                ' it was created with.
                [Err].Parametri = ParametriErr.TrimEnd(",").Replace(",", ", ")
                [Err].Nota = ""
                [Err].Messaggi = ListaErr
            End If
            ' The message text picks the target table: "be_" goes to BloccoBloccante, "ba_" to
            ' BloccoAvvertimento, and anything else, including no message, to
            ' BloccoBloccantePreventivo. Hashtable.Add throws if the same "OD_" key is already
            ' present, and that also ends in the Catch.
            If [Err].Messaggi.Contains("be_") Then
                HashErrBlocc.Add("OD_" & [Err].Parametri, [Err].Clone)
            ElseIf [Err].Messaggi.Contains("ba_") Then
                HashErrBloccAvv.Add("OD_" & [Err].Parametri, [Err].Clone)
            Else
                HashErr.Add("OD_" & [Err].Parametri, [Err].Clone)
            End If
            ' Writes the tables back under their keys. They are the same instances that were
            ' modified above.
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.BloccoBloccantePreventivo) = HashErr
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.BloccoAvvertimento) = HashErrBloccAvv
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.BloccoBloccante) = HashErrBlocc
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' HashControlli is ByRef, so the caller's reference is replaced by a new table. That
            ' table holds only the Errore key, mapped to a one-item ArrayList carrying
            ' "er_controllablocchi".
            HashControlli = New Hashtable
            Dim resblk As New TelnoVan.TelnoVan.ResultBlk
            resblk.Messaggi = "er_controllablocchi"
            Dim ele As New ArrayList
            ele.Add(resblk)
            HashControlli(TelnoVan.TelnoVan.TipoBloccoMov.Errore) = ele
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection on Login.DBAziendaString and runs the full overload with no
    ''' transaction. Any failure returns "er_controllablocchi_valoreriga" instead of raising.
    ''' </summary>
    Public Function ControllaBlocchi_ValoreRiga(ByRef ProdottoErrore As String, ListaParametriFatt As Dictionary(Of String, String), ByVal Azione As String,
                                                CodiceCausale As String, Elemento As String, KDaAnaliz As String, KRigheDDT As String, KRigheord As String) As String
        Dim DBDati As New OdbcConnection
        Try
            DBDati.ConnectionString = Login.DBAziendaString
            DBDati.Open()
            ControllaBlocchi_ValoreRiga = ControllaBlocchi_ValoreRiga(DBDati, Nothing, ProdottoErrore, ListaParametriFatt, Azione, CodiceCausale, Elemento, KDaAnaliz, KRigheDDT, KRigheord)
            DBDati.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaBlocchi_ValoreRiga = "er_controllablocchi_valoreriga"
        Finally
            ' Closes the connection here as well, because the Catch path leaves it open when the
            ' failure happens after Open.
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the caller's connection without a transaction and leaves opening and closing it to the
    ''' caller.
    ''' </summary>
    Public Function ControllaBlocchi_ValoreRiga(ByRef DBData As OdbcConnection, ByRef ProdottoErrore As String, ListaParametriFatt As Dictionary(Of String, String),
                                                ByVal Azione As String, CodiceCausale As String, Elemento As String, KDaAnaliz As String, KRigheDDT As String, KRigheord As String) As String
        Try
            ControllaBlocchi_ValoreRiga = ControllaBlocchi_ValoreRiga(DBData, Nothing, ProdottoErrore, ListaParametriFatt, Azione, CodiceCausale, Elemento, KDaAnaliz, KRigheDDT, KRigheord)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ControllaBlocchi_ValoreRiga = "er_controllablocchi_valoreriga"
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when no row is flagged, and also when Azione matches no branch. Otherwise it
    ''' returns "at_presenterigaprezzozero" and sets ProdottoErrore to the flagged product. Fetch
    ''' failures are thrown, logged and returned as "er_controllablocchi_valoreriga". KDaAnaliz,
    ''' KRigheDDT and KRigheord hold either a single key or a comma-separated key list, depending on
    ''' the branch.
    ''' </summary>
    Public Function ControllaBlocchi_ValoreRiga(ByRef DBData As OdbcConnection, ByRef DBDataTran As OdbcTransaction,
                                                ByRef ProdottoErrore As String, ListaParametriFatt As Dictionary(Of String, String),
                                                ByVal Azione As String, ByVal CodiceCausale As String,
                                                ByVal Elemento As String, ByVal KDaAnaliz As String, ByVal KRigheDDT As String, ByVal KRigheord As String) As String
        Try
            Dim AziStaff As New FunzioniPegasoWeb(Login)
            Dim AziendaStaff As New FunzioniAnagrafiche(Login)
            Dim FunzioniResi As New FunzioniResiComm(Login)
            Dim FunzioniDDT As New FunzioniDDTVendita(Login)
            Dim FunzioniOrdini As New FunzioniOrdiniVendita(Login)

            ' Sets the default result up front, so paths that find no zero-price row return an
            ' empty string.
            ControllaBlocchi_ValoreRiga = ""
            ' Azione is trimmed but compared case-sensitively, so the value must match these
            ' lowercase literals exactly.
            If Trim(Azione) = "creafatturadaddt" Then
                Dim Riga As FunzioniDDTVendita.RigaDDT
                Dim RigheDDT As ArrayList = FunzioniDDT.RecuperaRigheDDTVenditaNonEvaseCompletamenteDaKDDt(DBData, DBDataTran, Trim(KDaAnaliz), True, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, 0, 0, "")
                If RigheDDT IsNot Nothing AndAlso RigheDDT IsNot DBNull.Value AndAlso RigheDDT.Count > 0 Then
                    ' Rows whose TipoRiga is Omaggio are skipped. The first priced row with Prezzo
                    ' 0 sets the result and ends the scan.
                    For Each Riga In RigheDDT
                        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                            If Riga.Prezzo = 0 Then
                                ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                                ProdottoErrore = Riga.Prodotto
                                Exit For
                            End If
                        End If
                    Next
                End If
            ElseIf Trim(Azione) = "creanotaaccreditodaresocommerciale" Then
                ' Unlike the other branches, return rows are not filtered by TipoRiga. Every
                ' return row with Prezzo 0 counts, and the product comes from CodiceProdotto.
                Dim Riga As FunzioniResiComm.RigaReso
                Dim RigheReso As ArrayList = FunzioniResi.RecuperaRigheReso(DBData, DBDataTran, Trim(KDaAnaliz))
                If RigheReso IsNot Nothing AndAlso RigheReso IsNot DBNull.Value AndAlso RigheReso.Count > 0 Then
                    For Each Riga In RigheReso
                        If Riga.Prezzo = 0 Then
                            ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                            ProdottoErrore = Riga.CodiceProdotto
                            Exit For
                        End If
                    Next
                End If
            ElseIf Trim(Azione) = "creafatturadaallestimento" Then
                Dim FunzioniAlles As New FunzioniAllestimentiVendita(Login)
                Dim RigheAlles As ArrayList = FunzioniAlles.RecuperaRigheAllestimentoVendita(DBData, DBDataTran, Trim(KDaAnaliz), True, FunzioniCommenti.ModalitaRestituzioneNota.Html, 0, "", True)
                If RigheAlles IsNot Nothing AndAlso RigheAlles IsNot DBNull.Value AndAlso RigheAlles.Count > 0 Then
                    For Each Riga As FunzioniAllestimentiVendita.RigaAllestimento In RigheAlles
                        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                            If Riga.Prezzo = 0 Then
                                ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                                ProdottoErrore = Riga.Prodotto
                                Exit For
                            End If
                        End If
                    Next
                End If
            ElseIf Trim(Azione) = "inseriscirigheintransito" Then
                ' Each key is fetched on its own. Blank pieces are skipped, so "4,,7," checks only
                ' rows 4 and 7.
                If Trim(KRigheDDT) <> "" Then
                    Dim stringheSplitted As String() = Trim(KRigheDDT).Split(",")
                    For Each stringa As String In stringheSplitted
                        If Trim(stringa) <> "" Then
                            Dim Riga As FunzioniDDTVendita.RigaDDT = FunzioniDDT.RecuperaRigaDDTVendita(DBData, DBDataTran, Trim(stringa), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            ' A returned row with Chiave 0 or less counts as not found. The
                            ' exception is caught below and becomes the generic error result.
                            If Riga.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaDDTVendita_" & Trim(stringa))
                            Else
                                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                                    If Riga.Prezzo = 0 Then
                                        ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                                        ProdottoErrore = Riga.Prodotto
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
                ' The order keys are scanned even after a DDT row was flagged. A zero-price order
                ' row found here overwrites ProdottoErrore with its own product.
                If Trim(KRigheord) <> "" Then
                    Dim stringheSplitted As String() = Trim(KRigheord).Split(",")
                    For Each stringa As String In stringheSplitted
                        If Trim(stringa) <> "" Then
                            Dim Riga As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdini.RecuperaRigaOrdineVendita(DBData, DBDataTran, Trim(stringa), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If Riga.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineVendita_" & stringa)
                            Else
                                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                                    If Riga.Prezzo = 0 Then
                                        ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                                        ProdottoErrore = Riga.Prodotto
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            ElseIf Trim(Azione) = "inseriscirighe" Then
                If Trim(KRigheord) <> "" Then
                    Dim stringheSplitted As String() = Trim(KRigheord).Split(",")
                    For Each stringa As String In stringheSplitted
                        If Trim(stringa) <> "" Then
                            Dim Riga As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdini.RecuperaRigaOrdineVendita(DBData, DBDataTran, Trim(stringa), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                            If Riga.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaRigaOrdineVendita_" & stringa)
                            Else
                                If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                                    If Riga.Prezzo = 0 Then
                                        ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                                        ProdottoErrore = Riga.Prodotto
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            ElseIf Trim(Azione) = "aggiungirighedachiaveddt" Then
                ' KDaAnaliz is passed untrimmed here, and the returned list is iterated without
                ' the Nothing and Count checks used by the other branches.
                Dim RigheDDT As ArrayList = FunzioniDDT.RecuperaRigheDDTVendita(DBData, DBDataTran, KDaAnaliz, "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", 0, "")
                For Each Riga As FunzioniDDTVendita.RigaDDT In RigheDDT
                    If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                        If Riga.Prezzo = 0 Then
                            ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                            ProdottoErrore = Riga.Prodotto
                            Exit For
                        End If
                    End If
                Next
            ElseIf Trim(Azione) = "aggiungirigaordine" Then
                ' A single order row is checked, so no loop exit is needed.
                Dim Riga As FunzioniOrdiniVendita.RigaOrdine = FunzioniOrdini.RecuperaRigaOrdineVendita(DBData, DBDataTran, Trim(KDaAnaliz), False, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                If Riga.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineVendita_" & KDaAnaliz)
                Else
                    If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                        If Riga.Prezzo = 0 Then
                            ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                            ProdottoErrore = Riga.Prodotto
                        End If
                    End If
                End If
            ElseIf Trim(Azione) = "confermaprefatture" Then
                Dim RigheFatt As ArrayList = RecuperaRigheFatturaVendita(DBData, DBDataTran, Trim(KDaAnaliz), "", False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "", "")
                If RigheFatt IsNot Nothing AndAlso RigheFatt IsNot DBNull.Value AndAlso RigheFatt.Count > 0 Then
                    ' There is no Exit For, so every zero-price priced row is visited and
                    ' ProdottoErrore ends with the product of the last one.
                    For Each Riga As FunzioniFattureVendita.RigaFattura In RigheFatt
                        If Riga.TipoRiga <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Omaggio Then
                            If Riga.Prezzo = 0 Then
                                ControllaBlocchi_ValoreRiga = "at_presenterigaprezzozero"
                                ProdottoErrore = Riga.Prodotto
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Results already set before the failure are discarded in favour of the error code.
            Utility.LogRecord(ex, Login.Utente)
            ControllaBlocchi_ValoreRiga = "er_controllablocchi_valoreriga"
        End Try
    End Function

    ''' <summary>
    ''' Opens its own connection on Login.DBString, not the DBAziendaString used by
    ''' ControllaBlocchi_ValoreRiga. It returns Nothing when opening or the lookup fails, so callers
    ''' must test for Nothing.
    ''' </summary>
    Public Function RecuperaDDTAssociateAFattura(ChiaveFattura As Integer) As SortedList
        Dim DBDati As New OdbcConnection
        Dim [ris] As SortedList
        Try
            DBDati.ConnectionString = Login.DBString
            DBDati.Open()
            [ris] = RecuperaDDTAssociateAFattura(DBDati, Nothing, ChiaveFattura)
            DBDati.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            [ris] = Nothing
        Finally
            If DBDati.State <> ConnectionState.Closed Then
                DBDati.Close()
            End If
        End Try
        Return [ris]
    End Function

    ''' <summary>
    ''' Runs on the caller's open connection without a transaction and returns Nothing on failure.
    ''' Opening and closing the connection are left to the caller.
    ''' </summary>
    Public Function RecuperaDDTAssociateAFattura(ByRef DBdata As OdbcConnection, ChiaveFattura As Integer) As SortedList
        Dim [ris] As SortedList
        Try
            [ris] = RecuperaDDTAssociateAFattura(DBdata, Nothing, ChiaveFattura)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            [ris] = Nothing
        End Try
        Return [ris]
    End Function

End Class
