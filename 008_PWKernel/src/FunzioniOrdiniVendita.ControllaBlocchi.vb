Imports System.Web

Imports TelnoVan.TelnoVan

Partial Public Class FunzioniOrdiniVendita

    'torna un hashtable TipoBloccoMov > (hashtable Prodotto > ArrayList di ResultBlk)


#Region "Controllo Blocchi"
    ''' <summary>
    ''' Funzione che ritorna in un hash i blocchi che seguono lo schema in opzione.
    ''' Nelle chiavi i tipi blocco
    ''' Nei valori di tipo hasha (hash prodotti->blocchi)
    ''' </summary>
    Public Function ControllaBlocchi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Azione As String, ByVal Elemento As String, ByVal Causale As String, ByVal DataOrdine As Integer, ByVal Prodotto As String, ByVal ChiaveRiga As String, ByVal ListaChiaviRighe As String, ByVal ChiaveTestataOrdine As Integer, ByVal ChiaveTestataOfferta As Integer, ByVal ReqTipoRiga As String, ByVal Quantita As Decimal, ByVal ChiaveListino As Integer, ByVal ValoreDaAggiungere As Decimal, ByVal ProdottiObsoletiDaSostituire As String) As Hashtable
        Dim Result As New Hashtable
        Dim TipoRiga As TipoRigaCicloAttivo

        Try
            Dim FunzionePW As New FunzioniPegasoWeb(Me.Login)
            Dim FunzioniEL As New FunzioniElementi(Me.Login)
            ' All four keys are created up front so every Result(...).Count check below finds a
            ' table. The sub-checks add their blocks into these tables in place.
            Result.Add(TipoBloccoMov.Articolo, New Hashtable)
            Result.Add(TipoBloccoMov.Elemento, New Hashtable)
            Result.Add(TipoBloccoMov.Fido, New Hashtable)
            Result.Add(TipoBloccoMov.Generici, New Hashtable)

            ' Azione is matched exactly against lowercase names. An unlisted action falls through
            ' and returns the four empty tables, which means no blocks.
            Select Case Azione

                Case "inseriscirigaordine"
                    ' non controllo i blocchi per adesso
                    Call Me.ControllaBlocchi_Elemento(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine)
                    ' Only Fido and Generici blocks stop the chain. Articolo and Elemento blocks
                    ' are collected and the next check still runs.
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine, ValoreDaAggiungere, False)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    ' When ReqTipoRiga is empty or Nothing, TipoRiga keeps its default value and
                    ' the product check is skipped. Non-numeric text makes CInt throw, which ends
                    ' in the generic error result.
                    If ReqTipoRiga <> "" Then TipoRiga = CInt(ReqTipoRiga)
                    If TipoRiga = TipoRigaCicloAttivo.Merce Then
                        'qui controllo i prodotti (si poteva fare anche sopra visto che e' tra le due chiavi, ma lo faccio qui per chiarezza
                        ' faccio una eccezione nel controllo liev3, le riga prodotto la esploso e controllo le distinte padre facendole passare come un articolo singolo
                        Call Me.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, Prodotto, 0, "", 0, "")
                    End If

                ' Products are checked here through the row-key list rather than a single product
                ' or an order key.
                Case "trasformarigheordineintransito"
                    '  non controllo i blocchi per adesso
                    ' considero i controlli con Fido dell'ordine e delle spedizioni concorrenti (da fare)
                    Call Me.ControllaBlocchi_Elemento(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Transito, Elemento, 0, 0)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Transito, Elemento, 0, 0, ValoreDaAggiungere, True)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If

                    '  qui controllo i prodotti
                    Call Me.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Transito, "", 0, ListaChiaviRighe, 0, "")
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If

                    ' controllo i Valori (aliquote iva, listini?)
                    Call Me.ControllaBlocchi_Valori(DBData, DBDataTran, Result, PosizioneRiga.Transito, Elemento, Causale, DataOrdine, ChiaveTestataOrdine, "", 0, 0.0, ChiaveListino)


                ' These actions change an existing order, so only the credit check on the order
                ' header is run, with the amount being added.
                Case "modificatestata", "sistemaprezzisconti", "saldarigaordine", "saldarighe", "riapririgaordine", "riapririghe", "modificarigaordine", "eliminarigaordine", "eliminarighe", "copiariga", "copiarighe", "calcolascontoextra", "inseriscipromozione", "calcolaspeseagg", "collegaprogramma", "scollegaprogramma"
                    'solo fido TR
                    Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine, ValoreDaAggiungere, False)

                Case "anteprimapdf", "archiviapdf", "archiviapdfinviamail", "inviamail"

                    ' Printing and mailing pass 0 as the value to add, so the credit check covers
                    ' the order as it stands.
                    Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine, 0.0, True)

                Case "inseriscirigaordineintransito"
                    '  non controllo i blocchi per adesso
                    If If(ReqTipoRiga, "").Trim() <> "" Then TipoRiga = CInt(ReqTipoRiga)
                    If TipoRiga = TipoRigaCicloAttivo.Merce Then
                        'qui controllo i prodotti per evitare sbagli tra i due livelli
                        Call Me.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Transito, Prodotto, 0, "", 0, "")
                    End If

                    'copiato  inseriscirigaordine
                Case "nuoverigheordineintransito"
                    '  non controllo i blocchi per adesso
                    Call Me.ControllaBlocchi_Elemento(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Transito, Elemento, 0, 0)
                    ' This nested form behaves like the early returns elsewhere: the credit check
                    ' runs only if no Fido or Generici block was found.
                    If Result(TipoBloccoMov.Fido).Count = 0 AndAlso Result(TipoBloccoMov.Generici).Count = 0 Then
                        Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Transito, Elemento, 0, 0, ValoreDaAggiungere, True)
                    End If

                Case "copiaordine"
                    '  non controllo i blocchi per adesso
                    Call Me.ControllaBlocchi_Elemento(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, Elemento, 0, 0)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, Elemento, 0, 0, ValoreDaAggiungere, True)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    'cotrollo i prodotti 
                    ' faccio una eccezione nel controllo liev3, le riga prodotto la esploso e controllo le distinte padre facendole passare come un articolo singolo
                    Call Me.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, "", 0, "", ChiaveTestataOrdine, "")
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    ' controllo i Valori (aliquote iva, listini?)
                    Call Me.ControllaBlocchi_Valori(DBData, DBDataTran, Result, PosizioneRiga.Testata, Elemento, Causale, DataOrdine, ChiaveTestataOrdine, "", 0, 0.0, ChiaveListino)

                ' The quote is checked with the quote-side functions and ChiaveTestataOfferta, but
                ' under the sales-order function code. In the value check the quote key goes in
                ' the quote slot, and the order key is 0.
                Case "creaordinedaofferta"
                    'uso la funzione dell'offerta
                    Dim FunzioniOF As New FunzioniOfferteVendita(Me.Login)
                    ' non controllo i blocchi per adesso
                    ' controllo l'esistenza degli articoli
                    Call FunzioniOF.ControllaBlocchi_Elemento(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, FunzioniOfferteVendita.PosizioneRiga.Transito, "", 0, ChiaveTestataOfferta)
                    If Result(TipoBloccoMov.Fido).Count = 0 AndAlso Result(TipoBloccoMov.Generici).Count = 0 Then
                        Call FunzioniOF.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, FunzioniOfferteVendita.PosizioneRiga.Transito, "", 0, ChiaveTestataOfferta)
                        If Result(TipoBloccoMov.Fido).Count = 0 AndAlso Result(TipoBloccoMov.Generici).Count = 0 Then
                            ' controllo le regole di Prodotto/Offerte
                            Call FunzioniOF.ControllaBlocchi_ProdottoRigheOfferta(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, FunzioniOfferteVendita.PosizioneRiga.Testata, "", 0, "", ChiaveTestataOfferta, ProdottiObsoletiDaSostituire, DataOrdine)
                            If Result(TipoBloccoMov.Fido).Count = 0 AndAlso Result(TipoBloccoMov.Generici).Count = 0 Then
                                ' controllo i Valori (aliquote iva, listini?)
                                Call Me.ControllaBlocchi_Valori(DBData, DBDataTran, Result, PosizioneRiga.Testata, "", "", 0, 0, "", ChiaveTestataOfferta, 0.0, ChiaveListino)
                            End If
                        End If
                    End If

                ' The existing-order check runs first. The remaining steps use AllVen rules rather
                ' than OrdVen.
                Case "creaallestimento" ' si usa la teroiche funzioni di ControllaBlocchi_Elemento del proprio elemento
                    Call Me.ControllaBlocchi_Ordini(DBData, DBDataTran, Result, ChiaveTestataOrdine, "", "")
                    If Result(TipoBloccoMov.Fido).Count = 0 AndAlso Result(TipoBloccoMov.Generici).Count = 0 Then
                        ' e lo trovo: FunzioniPegasoWeb.BloccoMov_Funzione.AllVen è il blocco del numero esistente di allestimenti
                        Call Me.ControllaBlocchi_Elemento(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine)
                        ' controllo la regola specializzata
                        If Result(TipoBloccoMov.Fido).Count = 0 AndAlso Result(TipoBloccoMov.Generici).Count = 0 Then
                            Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine, ValoreDaAggiungere, True)
                            'contollo i prodotti
                            If Result(TipoBloccoMov.Fido).Count = 0 AndAlso Result(TipoBloccoMov.Generici).Count = 0 Then
                                Call Me.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, PosizioneRiga.Testata, "", 0, "", ChiaveTestataOrdine, "")
                            End If
                        End If
                    End If

                Case "confermainordine"
                    '  non controllo i blocchi per adesso
                    'considero i controlli con Fido dell'ordine e delle spedizioni concorrenti (da fare)
                    Call Me.ControllaBlocchi_Elemento(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, Elemento, ChiaveRiga, 0)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, Elemento, ChiaveRiga, 0, ValoreDaAggiungere, True)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    'contollo i prodotti
                    Call Me.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, "", ChiaveRiga, "", 0, "")

                Case "creaordinedareclamo"
                    '  controllo che l'ordine che sto copiando esista
                    Call Me.ControllaBlocchi_Elemento(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, Elemento, 0, 0)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If
                    ' controllo la regola specializzata
                    Call Me.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Result, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, Elemento, 0, 0, ValoreDaAggiungere, True)
                    If Result(TipoBloccoMov.Fido).Count > 0 OrElse Result(TipoBloccoMov.Generici).Count > 0 Then
                        'ho trovato errori, esco subito
                        Return Result
                    End If

            End Select
            Return Result

        Catch ex As System.Exception

            ' The exception is logged with the current user before the result is replaced, so the
            ' cause is kept in the log only.
            Utility.LogRecord(ex, Me.Login.Utente)
            ' On any exception the partial result is discarded, not merged: the caller gets only
            ' the Generici key, holding an ArrayList with one ResultBlk whose Messaggi is
            ' "er_controllablocchi". Articolo, Elemento and Fido are absent, and Generici is an
            ' ArrayList here rather than the Hashtable used on the normal path.
            Result = New Hashtable
            Dim Ritorno As New ResultBlk
            Ritorno.Messaggi = "er_controllablocchi"
            Dim RitornoList As New ArrayList
            RitornoList.Add(Ritorno)
            Result.Add(TipoBloccoMov.Generici, RitornoList)
            Return Result
        End Try


    End Function
#End Region


End Class
