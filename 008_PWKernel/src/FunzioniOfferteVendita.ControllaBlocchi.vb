' Runs the pre-checks for sales offer actions and collects their findings in one Hashtable keyed
' by TipoBloccoMov, with sub-tables for blocking results, warnings, results filed under Entrambi,
' and errors under key -1. ControllaBlocchi picks from the action name which checks to chain, and
' passes the same table by reference to each check in turn. Each later check runs only while the
' Entrambi and -1 sub-tables are still empty. ControllaBlocchi_Elemento starts most chains: it
' resolves a customer code from an explicit code, an offer row or an offer header, asks
' FunzioniPegasoWeb.ControllaBloccoMov for that code's status, files the result, then repeats for
' the code's billing customer. On any exception either method logs it and leaves a fresh table
' holding only the -1 key.
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan

Imports Siberix.ReportWriter

Partial Public Class FunzioniOfferteVendita


    Public Function ControllaBlocchi(ByRef DBData As OdbcConnection,
                                 ByRef DBDataTran As OdbcTransaction,
                                 ByVal Azione As String,
                                 ByVal Elemento As String,
                                 ByVal Prodotto As String,
                                 ByVal ListaChiaviRighe As String,
                                 ByVal ChiaveTestata As Integer,
                                 ByVal ReqTipoRiga As String,
                                 ByVal DataOfferta As Integer,
                                 ByVal ProdottiObsoletiDaSostituire As String) As Hashtable
        ' Result table returned to the caller; its four sub-tables are filled by the checks chosen
        ' below.
        Dim HashControlli As New Hashtable
        Try
            Dim Funzioni As New FunzioniPegasoWeb(Login)


            'se non ho errori allora controllo i blocchi
            HashControlli.Add(TipoBloccoMov.SoloBloccanti, New Hashtable)
            ' All sub-tables are created before any check runs, because the Count tests below and
            ' the casts in ControllaBlocchi_Elemento expect a table under each key.
            HashControlli.Add(TipoBloccoMov.SoloAvvisi, New Hashtable)
            HashControlli.Add(TipoBloccoMov.Entrambi, New Hashtable)
            ' Key -1, cast into TipoBloccoMov, collects errors; a non-empty -1 entry stops the
            ' chain just like a non-empty Entrambi entry.
            HashControlli.Add(CType(-1, TipoBloccoMov), New Hashtable)

            ' An Azione matching no Case runs no check and returns the four empty sub-tables.
            Select Case Azione
                Case "inseriscirigaofferta"
                    ' Elemento is passed empty, so the customer to check is read from the header
                    ' identified by ChiaveTestata.
                    ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, "", 0, ChiaveTestata)
                    ' Only the Entrambi and -1 sub-tables gate the next step; entries in
                    ' SoloBloccanti or SoloAvvisi do not stop the chain.
                    If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                        ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, "", 0, ChiaveTestata)
                        If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                            Dim TipoRigaForzato As TelnoVan.TelnoVan.TipoRigaCicloAttivo
                            ' When ReqTipoRiga is empty, TipoRigaForzato keeps the enum's default
                            ' value of zero; a non-numeric ReqTipoRiga makes CInt throw, and the
                            ' Catch returns the error table.
                            If ReqTipoRiga <> "" Then TipoRigaForzato = CInt(ReqTipoRiga)
                            If TipoRigaForzato = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                                ' Only rows of type Normale get the product check, on the single
                                ' product code in Prodotto.
                                ControllaBlocchi_ProdottoRigheOfferta(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, Prodotto, 0, "", 0, "", 0)
                            End If
                        End If
                    End If
                ' Inserting a transit row runs only the product check; no customer or credit check
                ' is made here.
                Case "inseriscirigaoffertaintransito"
                    Dim TipoRigaForzato As TelnoVan.TelnoVan.TipoRigaCicloAttivo
                    If ReqTipoRiga <> "" Then TipoRigaForzato = CInt(ReqTipoRiga)
                    If TipoRigaForzato = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                        ControllaBlocchi_ProdottoRigheOfferta(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Transito, Prodotto, 0, "", 0, "", 0)
                    End If
                ' The customer is checked by the code passed in Elemento, and no product or value
                ' check follows.
                Case "nuoverigheoffertaintransito", "inseriscirapportino"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, Elemento, 0, 0)
                    If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                        ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, Elemento, 0, 0)
                    End If
                Case "trasformarigheoffertaintransito"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, Elemento, 0, 0)
                    If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                        ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, Elemento, 0, 0)
                        If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                            ' The rows to check come from the key list ListaChiaviRighe, read as
                            ' transit rows.
                            ControllaBlocchi_ProdottoRigheOfferta(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Transito, "", 0, ListaChiaviRighe, 0, "", 0)
                            If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                                ' This is the only call that passes DataOfferta; every other call
                                ' to ControllaBlocchi_Valori passes 0 in that position.
                                ControllaBlocchi_Valori(DBData, DBDataTran, HashControlli, PosizioneRiga.Transito, Elemento, "", 0, ListaChiaviRighe, 0, DataOfferta)
                            End If
                        End If
                    End If
                Case "copiaofferta"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, Elemento, 0, 0)
                    If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                        ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, Elemento, 0, 0)
                        If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                            ' Copying checks the products on every row of the source header
                            ' ChiaveTestata and also passes the list of obsolete products to be
                            ' replaced.
                            ControllaBlocchi_ProdottoRigheOfferta(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, "", 0, "", ChiaveTestata, ProdottiObsoletiDaSostituire, 0)
                            If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                                ControllaBlocchi_Valori(DBData, DBDataTran, HashControlli, PosizioneRiga.Testata, Elemento, "", 0, "", ChiaveTestata, 0)
                            End If
                        End If
                    End If
                Case "anteprimapdf", "generaxlsrighe", "archiviapdfinviamail", "archiviapdf"
                    ' Print and export actions take the customer from the header, like the row
                    ' insert, but continue to the product and value checks on that header's rows.
                    ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, "", 0, ChiaveTestata)
                    If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                        ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, "", 0, ChiaveTestata)
                        If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                            ControllaBlocchi_ProdottoRigheOfferta(DBData, DBDataTran, HashControlli, FunzioniPegasoWeb.BloccoMov_Funzione.OffVen, PosizioneRiga.Testata, "", 0, "", ChiaveTestata, "", 0)
                            If HashControlli.Item(TipoBloccoMov.Entrambi).Count = 0 AndAlso HashControlli(CType(-1, TipoBloccoMov)).Count = 0 Then
                                ControllaBlocchi_Valori(DBData, DBDataTran, HashControlli, PosizioneRiga.Testata, Elemento, "", 0, "", ChiaveTestata, 0)
                            End If
                        End If
                    End If
            End Select

            Return HashControlli

        Catch ex As Exception
            ' Any exception, including one thrown inside a called check, ends up here.
            Utility.LogRecord(ex, Login.Utente)

            ' Partial results are discarded; the caller receives a table containing only the -1
            ' key.
            HashControlli = New Hashtable

            Dim ResBlk As New ResultBlk
            ResBlk.Messaggi = "er_controllablocchi"
            Dim Risultati As New ArrayList
            Risultati.Add(ResBlk)
            ' The -1 entry here is an ArrayList holding one ResultBlk, unlike the Hashtable placed
            ' under -1 at the start.
            HashControlli.Add(CType(-1, TipoBloccoMov), Risultati)

            Return HashControlli
        End Try
    End Function

    ''' <summary>
    ''' Lancia il controllo dei blocchi/fidi per l'elemento indicato
    ''' </summary>
    ''' <param name="DBData">DBData</param>
    ''' <param name="DBDataTran">DBDataTran</param>
    ''' <param name="HashControlli">HashControlli da ritornare</param>
    ''' <param name="FunzioneDaControllare">Funzione da controllare</param>
    ''' <param name="PosizioneRighe">Identifica le righe da controllare con la natura del prodotto</param>
    ''' <param name="Elemento">Elemento da controllare</param>
    ''' <param name="ChiaveRiga">Chiave della riga da controllare</param>
    ''' <param name="ChiaveTestata">Chiave della testata da controllare</param>
    Public Sub ControllaBlocchi_Elemento(ByRef DBData As OdbcConnection,
                                         ByRef DBDataTran As OdbcTransaction,
                                         ByRef HashControlli As Hashtable,
                                         ByVal FunzioneDaControllare As FunzioniPegasoWeb.BloccoMov_Funzione,
                                         ByVal PosizioneRighe As PosizioneRiga,
                                         ByVal Elemento As String,
                                         ByVal ChiaveRiga As Integer,
                                         ByVal ChiaveTestata As Integer)
        ' The customer code is chosen in priority order: an explicit Elemento, then the row
        ' ChiaveRiga, then the header ChiaveTestata; if none yields a code, nothing is checked.
        Try
            Dim FunzionePW As New FunzioniPegasoWeb(Login)
            Dim FunzioniElem As New FunzioniElementi(Login)

            ' These casts need the sub-tables created by ControllaBlocchi; results are added to
            ' these same objects, so the caller's table sees them.
            Dim HashBlocchi As Hashtable = CType(HashControlli(TipoBloccoMov.SoloBloccanti), Hashtable)
            Dim HashStoriche As Hashtable = CType(HashControlli(TipoBloccoMov.Entrambi), Hashtable)
            Dim HashAvvisi As Hashtable = CType(HashControlli(TipoBloccoMov.SoloAvvisi), Hashtable)
            Dim Risultato As New ResultBlk

            If Elemento <> "" Then
                Risultato.Parametri = Elemento
                ' Parametri2 is a display suffix built from " - " and the RAGIONE value that
                ' an_enti holds for this CODICE.
                If If(Elemento, "").Trim <> "" Then Risultato.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", If(Elemento, "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
            ElseIf ChiaveRiga > 0 Then
                ' Only Transito and Testata positions are looked up; any other position leaves the
                ' code empty.
                If PosizioneRighe = PosizioneRiga.Transito Then
                    'se è una riga di una offerta in transito 
                    Dim Riga As FunzioniOfferteVendita.RigaOffertaInTransito = RecuperaRigaOffertaVenditaInTransito(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    ' A Chiave of zero or less means the row was not found; the exception is
                    ' caught below and turns into the error table.
                    If Riga.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOffertaVenditaInTransito_" & ChiaveRiga)
                    End If
                    ' Rows that are not of type Normale leave Parametri empty, so no block check
                    ' is made for them.
                    If Riga.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                        Risultato.Parametri = Riga.CodiceCliente
                        If If(Riga.CodiceCliente, "").Trim <> "" Then Risultato.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", If(Riga.CodiceCliente, "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                    End If

                ElseIf PosizioneRighe = PosizioneRiga.Testata Then
                    'se è una riga di una offerta
                    Dim RigaOff As FunzioniOfferteVendita.RigaOfferta = RecuperaRigaOffertaVendita(DBData, DBDataTran, ChiaveRiga, False, FunzioniCommenti.ModalitaRestituzioneNota.TextBox)
                    ' Same not-found rule as for transit rows, applied to a normal offer row.
                    If RigaOff.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOffertaVendita_" & ChiaveRiga)
                    End If
                    If RigaOff.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Normale Then
                        Risultato.Parametri = RigaOff.CodiceCliente
                        If If(RigaOff.CodiceCliente, "").Trim <> "" Then Risultato.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", If(RigaOff.CodiceCliente, "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
                    End If

                End If
            ElseIf ChiaveTestata > 0 Then
                Dim Testata As FunzioniOfferteVendita.TestataOffertaVendita = RecuperaTestataOffertaVendita(DBData, DBDataTran, ChiaveTestata)
                If Testata.Chiave <= 0 Then
                    Throw New Exception("Er_RecuperaTestataOffertaVendita_" & ChiaveTestata)
                End If
                ' For a header, the customer checked is IntestatarioOriginale.
                Risultato.Parametri = Testata.IntestatarioOriginale
                If If(Testata.IntestatarioOriginale, "").Trim <> "" Then Risultato.Parametri2 = " - " & Utility.GetCodeValue(Login.DBAziendaString, "an_enti", If(Testata.IntestatarioOriginale, "").Trim, "CODICE", "RAGIONE", True, Nothing, "") & ""
            End If

            If Risultato.Parametri <> "" Then
                ' The "EL_" key is looked up in all three sub-tables, so each customer code is
                ' checked at most once per table. This also keeps Hashtable.Add from throwing on a
                ' duplicate key.
                If Not HashStoriche.ContainsKey("EL_" & Risultato.Parametri) AndAlso
                   Not HashAvvisi.ContainsKey("EL_" & Risultato.Parametri) AndAlso
                   Not HashBlocchi.ContainsKey("EL_" & Risultato.Parametri) Then

                    ' Nota is cleared before the call so it can carry the note for this customer.
                    Risultato.Nota = ""
                    'se non è un blocco storico allora controllo il blocco modifiche
                    Risultato.Messaggi = FunzionePW.ControllaBloccoMov(DBData, DBDataTran,
                                                                       FunzioniPegasoWeb.BloccoMov_Soggetto.Elemento,
                                                                       FunzioneDaControllare,
                                                                       Risultato.Parametri, Risultato.Nota)
                    'N.B. la put modifica l'HashControlli istanziato in memoria grazie al puntatore
                    If Risultato.Messaggi.Contains("be_") Then
                        ' A message containing "be_" anywhere goes to Entrambi, which stops
                        ' ControllaBlocchi's chain. One containing "ba_" is filed as a warning.
                        ' Any other message, including one with neither prefix, is filed under
                        ' SoloBloccanti.
                        HashStoriche.Add("EL_" & Risultato.Parametri, Risultato.Clone)
                    ElseIf Risultato.Messaggi.Contains("ba_") Then
                        HashAvvisi.Add("EL_" & Risultato.Parametri, Risultato.Clone)
                    Else
                        HashBlocchi.Add("EL_" & Risultato.Parametri, Risultato.Clone)
                    End If

                End If

            End If

            HashControlli.Item(TipoBloccoMov.SoloBloccanti) = HashBlocchi
            HashControlli.Item(TipoBloccoMov.SoloAvvisi) = HashAvvisi
            HashControlli.Item(TipoBloccoMov.Entrambi) = HashStoriche

            'recupero l'anagrafica dell'elemento così controllo se esiste o meno un righato e l'intestatario
            If Risultato.Parametri <> "" Then
                ' The master record is read even when the code was already checked, so the billing
                ' customer is still followed.
                Dim AnagraficaElem As FunzioniElementi.AnagraficaElementi = FunzioniElem.PrelevaAnagraficaElementi(DBData, DBDataTran, If(Risultato.Parametri, "").Trim,
                                                                                               FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare,
                                                                                               False, False, False, False, False)
                ' An empty Codice means no master record exists for the code, which is treated as
                ' an error.
                If If(AnagraficaElem.Codice, "").Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & If(Risultato.Parametri, "").Trim)
                End If

                ' Example: customer C1 whose billing customer is C2 gets C1 checked first, then C2
                ' through the recursive call. C2 is passed as Elemento, so the row and header
                ' lookups are skipped. Recursion continues while each code has a different,
                ' non-empty billing customer.
                If If(AnagraficaElem.ClienteFatturazione, "").Trim <> "" AndAlso
                   If(AnagraficaElem.Codice, "").Trim <> If(AnagraficaElem.ClienteFatturazione, "").Trim Then
                    'cerco i blocchi dell'intestatario
                    ControllaBlocchi_Elemento(DBData, DBDataTran, HashControlli, FunzioneDaControllare, PosizioneRighe,
                                              If(AnagraficaElem.ClienteFatturazione, "").Trim, ChiaveRiga, ChiaveTestata)
                End If


            End If

        Catch ex As Exception
            ' Errors from any recursion level land in that level's own Catch.
            Utility.LogRecord(ex, Login.Utente)

            ' HashControlli is ByRef, so the caller's variable is replaced by this new table, and
            ' the earlier sub-tables are no longer reachable through it.
            HashControlli = New Hashtable

            Dim ResBlk As New ResultBlk
            ResBlk.Messaggi = "er_controllablocchi"
            Dim Risultati As New ArrayList
            Risultati.Add(ResBlk)
            ' Assigning through Item adds the -1 key to the empty table.
            HashControlli.Item(CType(-1, TipoBloccoMov)) = Risultati

        End Try
    End Sub


End Class
