' Runs the movement-block checks for sales orders and sorts each result into one of three outcome
' tables. The checks cover products on order rows, order-value limits for a customer and its
' billing client, and order headers. Every method reads the error, attention and forced-attention
' Hashtables out of the caller's HashControlli, adds entries under "PR_", "VA_" or "OV_" keys, and
' writes the tables back. Because an entry in any of the three tables marks a subject as already
' handled, the methods can be called one after another on the same HashControlli to build up a
' single result. If any step throws, the whole HashControlli is replaced by a table holding only a
' DefaultBlocco list with "er_controllablocchi".
Imports System.Data.Odbc
Imports System.Web
Imports System.Web.HttpContext
Imports System.Net.Mail
Imports System.Security.Cryptography.HashAlgorithm
Imports System.Security.Cryptography.MD5
Imports TelnoVan.TelnoVan

Imports System.Data.SqlClient

Imports OfficeOpenXml
Imports OfficeOpenXml.Table
Imports OfficeOpenXml.Style
Imports OfficeOpenXml.Drawing

Partial Public Class FunzioniOrdiniVendita

    ''' <summary>
    ''' Checks products for blocks on FunzioneDaControllare and stores each outcome under "PR_" plus
    ''' the product code. The first non-empty input picks the source, in this order: an explicit
    ''' Prodotto, then one row by ChiaveRiga, then rows by ListaChiaviRighe, then every row of
    ''' ChiaveTestata, then rows named by ListaChiaviComposte. PosizioneRighe chooses between
    ''' transit rows and rows of a saved order.
    ''' </summary>
    Sub ControllaBlocchi_ProdottoRigheOrdine(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef HashControlli As Hashtable, ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione, ByVal PosizioneRighe As PosizioneRiga, ByVal Prodotto As String, ByVal ChiaveRiga As Integer, ByVal ListaChiaviRighe As String, ByVal ChiaveTestata As Integer, Optional ByVal ListaChiaviComposte As String = "")

        Try

            Dim Funzioni As New FunzioniPegasoWeb(Login)

            Dim HashBloccoErrore As Hashtable
            Dim HashBloccoAttenzione As Hashtable
            Dim HashBloccoForzaAttenzione As Hashtable

            ' All three inner tables must already be in HashControlli. A missing one comes back as
            ' Nothing, and the first ContainsKey or Add on it throws into the Catch.
            HashBloccoForzaAttenzione = HashControlli(TipoBloccoMov.BloccoForzaAttenzione)
            HashBloccoErrore = HashControlli(TipoBloccoMov.BloccoErrore)
            HashBloccoAttenzione = HashControlli(TipoBloccoMov.BloccoAttenzione)

            ' One ResultBlk is reused for every product checked below. The tables therefore
            ' receive Blocco.Clone rather than Blocco itself, because the same object is
            ' overwritten for the next product.
            Dim Blocco As New ResultBlk

            ' When a product code is passed, it is checked directly and all row and header keys
            ' are ignored.
            If Prodotto <> "" Then

                Blocco.Parametri = Prodotto
                ' Parametri2 becomes " - " followed by the DESCRIZIONE that an_prod holds for this
                ' CODICE, for display next to the code.
                If If(Prodotto, "").Trim() <> "" Then Blocco.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_prod", If(Prodotto, "").Trim(), "CODICE", "DESCRIZIONE") & ""
                Blocco.Nota = ""
                Blocco.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Blocco.Parametri, Blocco.Nota)

                ' The message string decides the table. "be_" wins over "ba_" if both appear, and
                ' a result with neither still goes into the forced-attention table, so every
                ' checked product ends up in exactly one of the three tables.
                If Blocco.Messaggi.Contains("be_") Then
                    HashBloccoErrore.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                ElseIf Blocco.Messaggi.Contains("ba_") Then
                    HashBloccoAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                Else
                    HashBloccoForzaAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                End If

            Else

                ' A single row key has priority over the list and header keys. Only positive keys
                ' count, so 0 falls through to the other sources.
                If ChiaveRiga > 0 Then

                    If PosizioneRighe = PosizioneRiga.Transito Then

                        Dim RigaOrdineInTransito As RigaOrdineInTransito = RecuperaRigaOrdineVenditaInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        ' A Chiave of zero or less means the row could not be loaded. The
                        ' exception carries the row key into the log, and the Catch turns it into
                        ' the generic error result.
                        If RigaOrdineInTransito.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVenditaInTransito_" & ChiaveRiga)

                        ' Only Normale rows whose product is not yet in any table are taken.
                        ' Otherwise Blocco.Parametri stays unset and the check below is skipped.
                        If RigaOrdineInTransito.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso Not HashBloccoForzaAttenzione.ContainsKey("PR_" & RigaOrdineInTransito.Prodotto) AndAlso Not HashBloccoAttenzione.ContainsKey("PR_" & RigaOrdineInTransito.Prodotto) AndAlso Not HashBloccoErrore.ContainsKey("PR_" & RigaOrdineInTransito.Prodotto) Then
                            Blocco.Parametri = RigaOrdineInTransito.Prodotto
                            Blocco.Parametri2 = RigaOrdineInTransito.DescrizioneProdotto
                        End If

                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then

                        Dim RigaOrdine As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)

                        If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso Not HashBloccoForzaAttenzione.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashBloccoAttenzione.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashBloccoErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                            Blocco.Parametri = RigaOrdine.Prodotto
                            Blocco.Parametri2 = RigaOrdine.DescrizioneProdotto
                        End If

                    End If

                    ' In VB an unset string compares equal to "", so a row filtered out above
                    ' leads to no ControllaBloccoMov call.
                    If Blocco.Parametri <> "" Then
                        Blocco.Nota = ""
                        Blocco.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Blocco.Parametri, Blocco.Nota)

                        If Blocco.Messaggi.Contains("be_") Then
                            HashBloccoErrore.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                        ElseIf Blocco.Messaggi.Contains("ba_") Then
                            HashBloccoAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                        Else
                            HashBloccoForzaAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                        End If
                    End If

                Else

                    ' The key list is passed through as a comma-separated string and loaded in one
                    ' call. It is not split here.
                    If ListaChiaviRighe <> "" Then

                        If PosizioneRighe = PosizioneRiga.Transito Then

                            Dim RigheOrdineInTransitoDaChiaviRighe As ArrayList = RecuperaRigheOrdineVenditaInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                            ' The loop runs only for a real, non-empty ArrayList, so a missing or
                            ' empty result adds nothing.
                            If Not RigheOrdineInTransitoDaChiaviRighe Is Nothing AndAlso Not RigheOrdineInTransitoDaChiaviRighe Is DBNull.Value AndAlso RigheOrdineInTransitoDaChiaviRighe.Count > 0 Then
                                For Each RigaOrdineInTransito As RigaOrdineInTransito In RigheOrdineInTransitoDaChiaviRighe
                                    ' Checking all three tables first means each product is tested
                                    ' once even if it appears on several rows. For example, rows
                                    ' for products A, A and B produce two ControllaBloccoMov
                                    ' calls.
                                    If RigaOrdineInTransito.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso Not HashBloccoForzaAttenzione.ContainsKey("PR_" & RigaOrdineInTransito.Prodotto) AndAlso Not HashBloccoAttenzione.ContainsKey("PR_" & RigaOrdineInTransito.Prodotto) AndAlso Not HashBloccoErrore.ContainsKey("PR_" & RigaOrdineInTransito.Prodotto) Then
                                        Blocco.Parametri = RigaOrdineInTransito.Prodotto
                                        Blocco.Parametri2 = RigaOrdineInTransito.DescrizioneProdotto

                                        Blocco.Nota = ""

                                        Blocco.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Blocco.Parametri, Blocco.Nota)

                                        If Blocco.Messaggi.Contains("be_") Then
                                            HashBloccoErrore.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                            ' The first product with an error ends the scan, and
                                            ' later rows are left unchecked. Attention results do
                                            ' not stop the loop.
                                            Exit For
                                        ElseIf Blocco.Messaggi.Contains("ba_") Then
                                            HashBloccoAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                        Else
                                            HashBloccoForzaAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                        End If
                                    End If
                                Next

                            End If

                        ElseIf PosizioneRighe = PosizioneRiga.Testata Then

                            Dim RigheOrdineDaChiaviRighe As ArrayList = RecuperaRigheOrdineVenditaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                            If Not RigheOrdineDaChiaviRighe Is Nothing AndAlso Not RigheOrdineDaChiaviRighe Is DBNull.Value AndAlso RigheOrdineDaChiaviRighe.Count > 0 Then
                                For Each RigaOrdine As RigaOrdine In RigheOrdineDaChiaviRighe
                                    If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso Not HashBloccoForzaAttenzione.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashBloccoAttenzione.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashBloccoErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                                        Blocco.Parametri = RigaOrdine.Prodotto
                                        Blocco.Parametri2 = RigaOrdine.DescrizioneProdotto

                                        Blocco.Nota = ""

                                        Blocco.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Blocco.Parametri, Blocco.Nota)

                                        If Blocco.Messaggi.Contains("be_") Then
                                            HashBloccoErrore.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                            ' This Exit For follows the same rule as the transit
                                            ' loop: scanning stops at the first error.
                                            Exit For
                                        ElseIf Blocco.Messaggi.Contains("ba_") Then
                                            HashBloccoAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                        Else
                                            HashBloccoForzaAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                        End If
                                    End If
                                Next

                            End If

                        End If

                    Else
                        ' The whole order is read by its header key. Unlike the other row
                        ' branches, this loop has no TipoRiga filter, so every row returned is
                        ' checked.
                        If ChiaveTestata > 0 Then

                            Dim RigheOrdine As New ArrayList

                            RigheOrdine = RecuperaRigheOrdineVendita(DBData, DBDataTran, ChiaveTestata, , False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox, 1)
                            If Not RigheOrdine Is Nothing AndAlso Not RigheOrdine Is DBNull.Value AndAlso RigheOrdine.Count > 0 Then
                                For Each RigaOrdine As RigaOrdine In RigheOrdine
                                    ' The same product seen on several rows of the order is
                                    ' checked only once.
                                    If Not HashBloccoForzaAttenzione.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashBloccoAttenzione.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashBloccoErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                                        Blocco.Parametri = RigaOrdine.Prodotto
                                        Blocco.Parametri2 = RigaOrdine.DescrizioneProdotto

                                        Blocco.Nota = ""

                                        Blocco.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Blocco.Parametri, Blocco.Nota)

                                        If Blocco.Messaggi.Contains("be_") Then
                                            HashBloccoErrore.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                            Exit For
                                        ElseIf Blocco.Messaggi.Contains("ba_") Then
                                            HashBloccoAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                        Else
                                            HashBloccoForzaAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                        End If
                                    End If
                                Next
                            End If

                        Else
                            ' Each composite key has the form "order-row". Only the row part is
                            ' used to load the rows.
                            If ListaChiaviComposte <> "" Then

                                Dim Chiavi As String = ""

                                Dim ChiaviComposte() As String = ListaChiaviComposte.Trim.Split(",")
                                For Each ChiaveComposta As String In ChiaviComposte
                                    ' For example, "10-55,10-56" builds Chiavi "55,56," and then,
                                    ' after TrimEnd, "55,56". An item without "-" makes index 1
                                    ' fail, and the Catch handles it.
                                    Dim Chiave As String = ChiaveComposta.Split("-")(1)
                                    Chiavi &= Chiave & ","
                                Next
                                Chiavi = Chiavi.TrimEnd(",")

                                ' The rebuilt key list goes through the same loader as
                                ' ListaChiaviRighe, so only rows of saved orders are read here,
                                ' never transit rows.
                                Dim RigheOrdine As ArrayList = RecuperaRigheOrdineVenditaDaChiaviRighe(DBData, DBDataTran, Chiavi, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                                If Not RigheOrdine Is Nothing AndAlso Not RigheOrdine Is DBNull.Value AndAlso RigheOrdine.Count > 0 Then

                                    For Each RigaOrdine As RigaOrdine In RigheOrdine
                                        If RigaOrdine.TipoRiga = TipoRigaCicloAttivo.Normale AndAlso Not HashBloccoForzaAttenzione.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashBloccoAttenzione.ContainsKey("PR_" & RigaOrdine.Prodotto) AndAlso Not HashBloccoErrore.ContainsKey("PR_" & RigaOrdine.Prodotto) Then
                                            Blocco.Parametri = RigaOrdine.Prodotto
                                            Blocco.Parametri2 = RigaOrdine.DescrizioneProdotto

                                            Blocco.Nota = ""

                                            Blocco.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.Prodotto, FunzioneDaControllare, Blocco.Parametri, Blocco.Nota)

                                            If Blocco.Messaggi.Contains("be_") Then
                                                HashBloccoErrore.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                                Exit For
                                            ElseIf Blocco.Messaggi.Contains("ba_") Then
                                                HashBloccoAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                            Else
                                                HashBloccoForzaAttenzione.Add("PR_" & Blocco.Parametri, Blocco.Clone)
                                            End If
                                        End If
                                    Next

                                End If

                            End If

                        End If

                    End If

                End If

            End If


            ' The tables read at the start are the same objects that were filled, and writing them
            ' back keeps HashControlli pointing at them under the same keys.
            HashControlli(TipoBloccoMov.BloccoForzaAttenzione) = HashBloccoForzaAttenzione
            HashControlli(TipoBloccoMov.BloccoAttenzione) = HashBloccoAttenzione
            HashControlli(TipoBloccoMov.BloccoErrore) = HashBloccoErrore


        Catch ex As Exception

            ' The exception is only logged here. The caller learns of the failure through the
            ' DefaultBlocco entry built below.
            Utility.LogRecord(ex, Login.Utente)

            ' HashControlli is ByRef, so the caller's variable now points to this new table.
            ' Everything collected earlier is no longer reachable through it.
            HashControlli = New Hashtable

            Dim Blocco As New ResultBlk
            Blocco.Messaggi = "er_controllablocchi"

            Dim elenco As New ArrayList
            elenco.Add(Blocco)
            ' DefaultBlocco holds an ArrayList of ResultBlk, not a Hashtable like the three
            ' outcome tables.
            HashControlli(TipoBloccoMov.DefaultBlocco) = elenco

        End Try

    End Sub

    ''' <summary>
    ''' Checks an order's total against the minimum and maximum order value set for a customer
    ''' (Elemento) and stores the result under "VA_" plus the customer code. The total comes from
    ''' transit rows or from a saved order, offer or row list, chosen by PosizioneRighe. The same
    ''' check is then repeated for the customer's billing client when that is a different record.
    ''' </summary>
    Sub ControllaBlocchi_Valori(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef HashControlli As Hashtable, ByVal PosizioneRighe As PosizioneRiga, ByVal Elemento As String, ByVal Causale As String, ByVal DataOrdine As Integer, ByVal ChiaveTestataOrdine As Integer, ByVal ListaChiaviRighe As String, ByVal ChiaveTestataOfferta As Integer, ByVal PrezzoScontato As Decimal, ByVal ChiaveListino As Integer)

        Try

            Dim Funzioni As New FunzioniPegasoWeb(Login)
            Dim FunzioniOfferte As New FunzioniOfferteVendita(Login)
            Dim FunzioniElementi As New FunzioniElementi(Login)

            Dim HashBloccoErrore As Hashtable
            Dim HashBloccoAttenzione As Hashtable
            Dim HashBloccoForzaAttenzione As Hashtable

            HashBloccoForzaAttenzione = HashControlli(TipoBloccoMov.BloccoForzaAttenzione)
            HashBloccoErrore = HashControlli(TipoBloccoMov.BloccoErrore)
            HashBloccoAttenzione = HashControlli(TipoBloccoMov.BloccoAttenzione)

            Dim Blocco As New ResultBlk

            ' An order header key has priority over an offer key. Either lookup checks that the
            ' record exists. The header's IntestatarioOriginale is used only when no Elemento was
            ' passed.
            If ChiaveTestataOrdine > 0 Then
                Dim Ordine As TestataOrdineVendita = RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveTestataOrdine)
                If Ordine.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataOrdineVendita_" & ChiaveTestataOrdine)
                If Elemento = "" Then Elemento = Ordine.IntestatarioOriginale
            ElseIf ChiaveTestataOfferta > 0 Then
                Dim Offerta As FunzioniOfferteVendita.TestataOffertaVendita = FunzioniOfferte.RecuperaTestataOffertaVendita(DBData, DBDataTran, ChiaveTestataOfferta)
                If Offerta.Chiave <= 0 Then Throw New Exception("er_ChiaveTestataOfferta_" & ChiaveTestataOfferta)
                If Elemento = "" Then Elemento = Offerta.IntestatarioOriginale
            End If

            ' A customer already present in any table under "VA_" is not evaluated again, which
            ' also matters for the billing-client call at the end.
            If Elemento <> "" AndAlso Not HashBloccoForzaAttenzione.ContainsKey("VA_" & Elemento) AndAlso Not HashBloccoAttenzione.ContainsKey("VA_" & Elemento) AndAlso Not HashBloccoErrore.ContainsKey("VA_" & Elemento) Then

                Dim Parametri As FunzioniElementi.ParametriFinanziari = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, DBDataTran, Elemento)

                ' When both limits are zero nothing is recorded, so the customer gets no "VA_"
                ' entry and a later call will read its parameters again.
                If Parametri.ValMinOrd > 0 OrElse Parametri.ValMaxOrd > 0 Then

                    Blocco.Parametri = Elemento
                    If If(Elemento, "").Trim() <> "" Then Blocco.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", If(Elemento, "").Trim(), "CODICE", "RAGIONE") & ""
                    Blocco.Nota = ""
                    Blocco.Messaggi = ""

                    ' Assigning Nothing to a Decimal gives 0, so the running total starts at zero.
                    Dim TotaleRighe As Decimal = Nothing

                    If PosizioneRighe = PosizioneRiga.Transito Then

                        Dim RigheOrdineInTransito As New ArrayList

                        ' Explicit row keys have priority. Without them, the transit rows are
                        ' selected by customer, Causale and ChiaveListino.
                        If ListaChiaviRighe <> "" Then
                            RigheOrdineInTransito = RecuperaRigheOrdineVenditaInTransitoDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, , FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                        Else
                            RigheOrdineInTransito = RecuperaRigheOrdineVenditeInTransito(DBData, DBDataTran, Elemento, Causale, , FunzioniCommenti.ModalitaRestituzioneNota.TextBox, ChiaveListino)
                        End If

                        For Each RigaOrdine As RigaOrdineInTransito In RigheOrdineInTransito

                            Dim PrzUniScontatoOrdine As Decimal = Nothing

                            ' The row's discounted unit price is converted into the company
                            ' currency only when the row currency differs, using DataOrdine for
                            ' the exchange. Otherwise the price is used as it is.
                            Dim PrezzoUnitarioRigaScontato As Decimal = CalcolaPrezzoScontatoRigaOrdineInTransito(RigaOrdine)

                            Dim CambioOrdine As Decimal = 1

                            PrzUniScontatoOrdine = PrezzoUnitarioRigaScontato
                            If Login.ValutaAzienda <> RigaOrdine.Valuta Then PrzUniScontatoOrdine = Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, RigaOrdine.Valuta, DataOrdine, PrezzoUnitarioRigaScontato, CambioOrdine)

                            ' Each row amount is rounded before it is added, so the total is the
                            ' sum of rounded row amounts. For example, 3 × 10.3333 becomes one
                            ' rounded row value, not three separate unrounded prices.
                            Dim ImportoRiga As Decimal = Move_Arrotonda(PrzUniScontatoOrdine * RigaOrdine.Quantita)
                            TotaleRighe = TotaleRighe + ImportoRiga
                        Next
                    ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                        ' Order header, then offer header, then row keys: the first available one
                        ' gives the stored total. If none is given, the total stays 0 before
                        ' PrezzoScontato is added.
                        If ChiaveTestataOrdine > 0 Then
                            TotaleRighe = RecuperaTestataOrdineVendita(DBData, DBDataTran, ChiaveTestataOrdine).TotaleOrdineVA
                        ElseIf ChiaveTestataOfferta > 0 Then
                            TotaleRighe = FunzioniOfferte.RecuperaTestataOffertaVendita(DBData, DBDataTran, ChiaveTestataOfferta).TotaleOffertaVA
                        ElseIf ListaChiaviRighe <> "" Then
                            Dim RigheOrdine As ArrayList = RecuperaRigheOrdineVenditaDaChiaviRighe(DBData, DBDataTran, ListaChiaviRighe, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                            For Each RigaOrdine As RigaOrdine In RigheOrdine
                                TotaleRighe += RigaOrdine.VaTotVA
                            Next
                        End If
                        ' PrezzoScontato is added only in this saved-document branch. Transit
                        ' totals come from their rows alone.
                        TotaleRighe += PrezzoScontato
                    End If

                    ' A limit of zero is ignored. For example, with ValMinOrd 500 and ValMaxOrd 0,
                    ' a total of 420 gives "ba_valoriord" with the customer's NotaImp as the note
                    ' in the attention table, while 600 goes to forced-attention. A value outside
                    ' the limits never produces an error entry here.
                    If (Parametri.ValMinOrd > 0 AndAlso TotaleRighe < Parametri.ValMinOrd) OrElse (Parametri.ValMaxOrd > 0 AndAlso TotaleRighe > Parametri.ValMaxOrd) Then
                        Blocco.Messaggi = "ba_valoriord"
                        Blocco.Nota = Parametri.NotaImp
                        HashBloccoAttenzione.Add("VA_" & Blocco.Parametri, Blocco.Clone)
                    Else
                        HashBloccoForzaAttenzione.Add("VA_" & Blocco.Parametri, Blocco.Clone)
                    End If
                End If
            End If


            ' The tables are written back before the billing-client call, because that call reads
            ' them from HashControlli again.
            HashControlli(TipoBloccoMov.BloccoForzaAttenzione) = HashBloccoForzaAttenzione
            HashControlli(TipoBloccoMov.BloccoAttenzione) = HashBloccoAttenzione
            HashControlli(TipoBloccoMov.BloccoErrore) = HashBloccoErrore

            ' The customer record is loaded even when no value check ran above. A missing record
            ' throws, and the Catch handles it.
            If If(Elemento, "").Trim() <> "" Then
                Dim Anagrafica As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, If(Elemento, "").Trim(), FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare)
                If If(Anagrafica.Codice, "").Trim() = "" Then Throw New Exception("er_PrelevaAnagraficaElementi_" & If(Elemento, "").Trim())

                ' When the billing client differs from the customer code, the same check runs for
                ' the billing client with all other arguments unchanged. The same total is
                ' therefore also tested against the billing client's limits, and that client's own
                ' billing client is checked in turn.
                If If(Anagrafica.Codice, "").Trim() <> If(Anagrafica.ClienteFatturazione, "").Trim() Then
                    ' HashControlli is passed on ByRef. If the nested call fails, the caller here
                    ' also sees the replaced table.
                    ControllaBlocchi_Valori(DBData, DBDataTran, HashControlli, PosizioneRighe, If(Anagrafica.ClienteFatturazione, "").Trim(), Causale, DataOrdine, ChiaveTestataOrdine, ListaChiaviRighe, ChiaveTestataOfferta, PrezzoScontato, ChiaveListino)
                End If
            End If

        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            ' Any collected entries are discarded in the caller's view, as in the product check.
            HashControlli = New Hashtable

            Dim Blocco As New ResultBlk
            Blocco.Messaggi = "er_controllablocchi"

            Dim elenco As New ArrayList
            elenco.Add(Blocco)
            HashControlli(TipoBloccoMov.DefaultBlocco) = elenco

        End Try

    End Sub

    ''' <summary>
    ''' Checks sales-order headers for blocks and stores each result under "OV_" plus the order key.
    ''' The header keys come from ChiaviOrdini when given. Otherwise they are taken from the order
    ''' part of composite "order-row" keys, or else found by loading each row in ChiaviRigheOrdini.
    ''' </summary>
    Sub ControllaBlocchi_Ordini(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByRef HashControlli As Hashtable, ByVal ChiaviOrdini As String, ByVal ChiaviRigheOrdini As String, ByVal ChiaveComposta As String)

        Try

            Dim Funzioni As New FunzioniPegasoWeb(Login)

            Dim HashBloccoErrore As Hashtable
            Dim HashBloccoAttenzione As Hashtable
            Dim HashBloccoForzaAttenzione As Hashtable

            HashBloccoForzaAttenzione = HashControlli(TipoBloccoMov.BloccoForzaAttenzione)
            HashBloccoErrore = HashControlli(TipoBloccoMov.BloccoErrore)
            HashBloccoAttenzione = HashControlli(TipoBloccoMov.BloccoAttenzione)

            ' With all three inputs empty, nothing is checked and the tables are written back
            ' unchanged.
            If ChiaviOrdini <> "" OrElse ChiaviRigheOrdini <> "" OrElse ChiaveComposta <> "" Then

                Dim Blocco As New ResultBlk

                Dim ChiaviOrdiniDaControllare As String = ChiaviOrdini

                ' A non-empty ChiaviOrdini is used exactly as given, and the composite and row
                ' keys are then ignored.
                If ChiaviOrdini = "" Then
                    If ChiaveComposta <> "" Then
                        Dim ChiaviComposte() As String = ChiaveComposta.Split(",")
                        For Each ChiaveComposta2 As String In ChiaviComposte
                            Dim ChiaveOrdine As String = ChiaveComposta2.Split("-")(0)
                            Dim ChiaveRiga As String = ChiaveComposta2.Split("-")(1)

                            ' Wrapping both strings in commas matches whole keys only. For
                            ' example, "10-55,10-56,12-7" builds "10,12,", because ",10,," already
                            ' contains ",10," when the second item arrives, and order 1 would not
                            ' match inside ",10,".
                            If Not ("," & ChiaviOrdiniDaControllare & ",").Contains("," & ChiaveOrdine & ",") Then ChiaviOrdiniDaControllare &= ChiaveOrdine & ","
                        Next
                    ElseIf ChiaviRigheOrdini <> "" Then
                        Dim Righe() As String = ChiaviRigheOrdini.Split(",")
                        ' Each item is converted to Integer by the loop variable, so a non-numeric
                        ' item throws into the Catch.
                        For Each ChiaveRiga As Integer In Righe

                            Dim RigaOrdine As RigaOrdine = RecuperaRigaOrdineVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                            ' Each row is loaded only to learn its order key. A missing row stops
                            ' the whole check through the Catch.
                            If RigaOrdine.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineVendita_" & ChiaveRiga)

                            If Not ("," & ChiaviOrdiniDaControllare & ",").Contains("," & RigaOrdine.ChiaveOrdine & ",") Then ChiaviOrdiniDaControllare &= RigaOrdine.ChiaveOrdine & ","
                        Next
                    End If
                End If

                ' The trailing comma left by the collection loops is removed, so the split does
                ' not produce an empty last item.
                If ChiaviOrdiniDaControllare.EndsWith(",") Then ChiaviOrdiniDaControllare = ChiaviOrdiniDaControllare.TrimEnd(",")

                Dim Ordini() As String = ChiaviOrdiniDaControllare.Split(",")
                ' Every order key is converted to Integer here as well, and an empty string, for
                ' example from an empty ChiaviOrdini item, fails the conversion.
                For Each ChiaveTestata As Integer In Ordini
                    Blocco.Parametri = ChiaveTestata
                    Blocco.Nota = ""

                    ' Orders are checked with function Nessuno, unlike products, which use the
                    ' function passed by the caller.
                    Blocco.Messaggi = Funzioni.ControllaBloccoMov(DBData, DBDataTran, FunzioniPegasoWeb.BloccoMov_Soggetto.OrdineVendita, FunzioniPegasoWeb.BloccoMov_Funzione.Nessuno, Blocco.Parametri, Blocco.Nota)

                    ' Every order in the list is checked: an error does not end this loop, unlike
                    ' the product scans.
                    If Blocco.Messaggi.Contains("be_") Then
                        HashBloccoErrore.Add("OV_" & Blocco.Parametri, Blocco.Clone)
                    ElseIf Blocco.Messaggi.Contains("ba_") Then
                        HashBloccoAttenzione.Add("OV_" & Blocco.Parametri, Blocco.Clone)
                    Else
                        HashBloccoForzaAttenzione.Add("OV_" & Blocco.Parametri, Blocco.Clone)
                    End If
                Next

            End If


            HashControlli(TipoBloccoMov.BloccoForzaAttenzione) = HashBloccoForzaAttenzione
            HashControlli(TipoBloccoMov.BloccoAttenzione) = HashBloccoAttenzione
            HashControlli(TipoBloccoMov.BloccoErrore) = HashBloccoErrore


        Catch ex As Exception

            Utility.LogRecord(ex, Login.Utente)

            HashControlli = New Hashtable

            Dim Blocco As New ResultBlk
            Blocco.Messaggi = "er_controllablocchi"

            Dim elenco As New ArrayList
            elenco.Add(Blocco)
            HashControlli(TipoBloccoMov.DefaultBlocco) = elenco

        End Try

    End Sub


End Class
