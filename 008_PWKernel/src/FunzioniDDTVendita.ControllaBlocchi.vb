' Collects the blocking conditions that apply to one delivery-note action before it runs. Select
' Case on Azione picks a fixed sequence of checks, some in this class and some in
' FunzioniAllestimentiVendita or FunzioniOrdiniVendita. Each check writes into the same Blocchi
' table, keyed by block category. Most sequences stop as soon as the Commerciale or Indefinito
' bucket holds an entry, so a later check only runs when the earlier ones found nothing of those
' kinds. Any exception is logged and replaced by a single generic Indefinito result.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniDDTVendita

#Region "ControllaBlocchi"

    'controlla se sotto il cliente ci sono blocchi 
    Public Function ControllaBlocchi(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ByVal Azione As String, ByVal Elemento As String, ByVal Causale As String, ByVal Magazzino As String, ByVal Valuta As String, ByVal Prodotto As String, ByVal ChiaveRigaDDT As Integer, ByVal ChiaveRigaOrdine As Integer, _
                                        ByVal ListaChiaviRigheAllestimento As String, _
                                        ByVal ChiaveTestataDDT As Integer, ByVal ChiaveTestataOrdine As Integer, ByVal ChiaveTestataAllestimento As Integer, _
                                        ByVal ReqTipoRiga As String, ByVal Quantita As Decimal, ByVal ValoreDaAggiungere As Decimal) As Hashtable

        ' Everything is inside one Try, so a failure in any check, or in converting ReqTipoRiga,
        ' ends in the Catch block. Entries already gathered are then thrown away.
        Try
            Dim MyPw As New FunzioniPegasoWeb(Login)
            Dim Blocchi As New Hashtable
            ' All four buckets are created up front because the code reads Blocchi(key).Count
            ' after every check. A Hashtable returns Nothing for a missing key, so .Count would
            ' then throw.
            Blocchi.Add(TipoBloccoMov.Commerciale, New Hashtable)
            Blocchi.Add(TipoBloccoMov.Amministrativo, New Hashtable)
            Blocchi.Add(TipoBloccoMov.Contabile, New Hashtable)
            Blocchi.Add(TipoBloccoMov.Indefinito, New Hashtable)

            Dim Operatore As String = ""
            Dim DataDDT As String = ""
            Dim AreaManager As String = ""
            Dim ChiaveRigheDDT As String = ""


            ' An Azione that matches no Case runs no check and returns the four empty buckets from
            ' the final Return.
            Select Case Azione


                ' Building from a preparation header runs four checks in order on
                ' ChiaveTestataAllestimento: the element, then ElementoFidoTR with
                ' ValoreDaAggiungere and True, then the product rows, then partial deliveries.
                Case "creaddtdaallestimento"
                    Dim FAll As New FunzioniAllestimentiVendita(Login)
                    FAll.ControllaBlocchi_Elemento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniAllestimentiVendita.PosizioneRiga.Testata, "", 0, ChiaveTestataAllestimento)
                    ' Only Commerciale or Indefinito entries stop the sequence. Amministrativo and
                    ' Contabile entries pile up and the next check still runs. The same test is
                    ' repeated after each check below.
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    FAll.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniAllestimentiVendita.PosizioneRiga.Testata, "", 0, ChiaveTestataAllestimento, ValoreDaAggiungere, True)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    FAll.ControllaBlocchi_ProdottoRigheAllestimento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniAllestimentiVendita.PosizioneRiga.Testata, "", 0, "", ChiaveTestataAllestimento, "")
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    ' The last check has no stop test after it. Whatever it adds is returned
                    ' together with the earlier non-stopping entries.
                    FAll.ControllaBlocchi_ConsegneParziali(DBData, DBDataTran, Blocchi, ChiaveTestataAllestimento)

                    Return Blocchi

                ' Building from an order starts with the order-level check on ChiaveTestataOrdine.
                ' Only then come the element, ElementoFidoTR and product-row checks on the same
                ' header.
                Case "creaddtdaordine"
                    Dim FOrd As New FunzioniOrdiniVendita(Login)
                    FOrd.ControllaBlocchi_Ordini(DBData, DBDataTran, Blocchi, ChiaveTestataOrdine, "", "")
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    ' The element check runs twice on the order header, first with the AllVen
                    ' function code and then with DDTVen. A block under either code stops the
                    ' sequence.
                    FOrd.ControllaBlocchi_Elemento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.AllVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    FOrd.ControllaBlocchi_Elemento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    FOrd.ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", 0, ChiaveTestataOrdine, ValoreDaAggiungere, True)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    FOrd.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", 0, "", ChiaveTestataOrdine, "")

                    Return Blocchi

                ' For new rows in transit there is no header key yet. The element and
                ' ElementoFidoTR checks take the Elemento string, with both numeric keys passed as
                ' 0.
                Case "nuoverigheddtintransito"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, Elemento)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If
                    ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, Elemento, 0, 0, ValoreDaAggiungere, True)

                    Return Blocchi

                Case "inseriscirigaddtintransito"

                    ' A blank ReqTipoRiga leaves the type at 0. Otherwise the string is implicitly
                    ' converted to the enum, and a non-numeric value throws and falls into the
                    ' Catch result.
                    Dim RadioButtonScelto As TelnoVan.TelnoVan.TipoRigaCicloAttivo = 0

                    If (Trim(ReqTipoRiga) = "") Then
                    Else
                        RadioButtonScelto = ReqTipoRiga
                    End If

                    ' Only a row of type Prodotto is checked. Any other type returns the four
                    ' empty buckets.
                    If RadioButtonScelto = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                        ControllaBlocchi_ProdottoRigheDDT(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Transito, Prodotto, 0)
                    End If
                    Return Blocchi

                Case "inseriscirigaddtintransitodaordine"
                    'Controllo se questo ordine è già stato completamente esaurito : verifica per vedere se sono più di 1 Ddt
                    Dim FOrd As New FunzioniOrdiniVendita(Login)

                    'Controllo deriva da ordine : se lo stesso ordine e stato gia caricato sullo stesso ddt x le stesse righe ordine
                    FOrd.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", ChiaveRigaOrdine, "", 0)
                    ' The condition is inverted compared with the other cases.
                    ' ControllaBlocchi_OrdinDDT runs only when the order-row check left both
                    ' stopping buckets empty.
                    If Blocchi(TipoBloccoMov.Commerciale).Count = 0 AndAlso Blocchi(TipoBloccoMov.Indefinito).Count = 0 Then
                        ControllaBlocchi_OrdinDDT(DBData, DBDataTran, Blocchi, PosizioneRiga.Transito, ChiaveRigaOrdine, 0, Elemento, Causale, Magazzino, Valuta)
                    Else
                        Return Blocchi
                    End If

                    Return Blocchi


                Case "inseriscirigheintransitodaallestimento"
                    Dim FAll As New FunzioniAllestimentiVendita(Login)
                    ' An empty ListaChiaviRigheAllestimento skips both checks, and the empty
                    ' buckets are returned.
                    If Not ListaChiaviRigheAllestimento = "" Then
                        FAll.ControllaBlocchi_ProdottoRigheAllestimento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniAllestimentiVendita.PosizioneRiga.Testata, "", 0, ListaChiaviRigheAllestimento, 0)
                        If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                            Return Blocchi
                        End If

                        ' ControllaBlocchi_OrdinDDT takes the row-key list as its last argument,
                        ' so every listed preparation row is considered in one call.
                        ControllaBlocchi_OrdinDDT(DBData, DBDataTran, Blocchi, PosizioneRiga.Transito, "", 0, Elemento, Causale, Magazzino, Valuta, 0, ListaChiaviRigheAllestimento)

                    End If
                    Return Blocchi


                ' Converting rows in transit runs five checks, each gated by the stop test. They
                ' are element, ElementoFidoTR, product rows, ControllaBlocchi_OrdinDDT and partial
                ' deliveries, all keyed by Elemento, Causale, Magazzino and Valuta.
                Case "trasformarigheddtintransito"
                    ControllaBlocchi_Elemento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, Elemento)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, Elemento, 0, 0, ValoreDaAggiungere, True)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    ControllaBlocchi_ProdottoRigheDDT(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Transito, "", 0, Elemento, Causale, Magazzino, Valuta)


                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    ControllaBlocchi_OrdinDDT(DBData, DBDataTran, Blocchi, PosizioneRiga.Transito, "", 0, Elemento, Causale, Magazzino, Valuta)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    ' The partial-delivery check comes last and is not gated, so its entries are
                    ' returned alongside any non-stopping ones.
                    ControllaBlocchi_ConsegneParziali(DBData, DBDataTran, Blocchi, Elemento, Causale, Magazzino, Valuta)


                    Return Blocchi

                ' Adding a row to an existing note checks the note header ChiaveTestataDDT. Unlike
                ' the creation cases, ElementoFidoTR gets False as its last argument.
                Case "inseriscirigaddt"

                    ControllaBlocchi_Elemento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, "", 0, ChiaveTestataDDT)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If


                    ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, "", 0, ChiaveTestataDDT, ValoreDaAggiungere, False)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    ' This case has no Return of its own. After the product check, control leaves
                    ' the Select and reaches the final Return.
                    ControllaBlocchi_ProdottoRigheDDT(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, Prodotto, 0)


                ' Adding a row from an order repeats the header checks of the previous case. It
                ' then checks the order row ChiaveRigaOrdine, and finally runs
                ' ControllaBlocchi_OrdinDDT against both the order row and ChiaveTestataDDT.
                Case "inseriscirigaddtdaordine"


                    Dim FOrd As New FunzioniOrdiniVendita(Login)


                    ControllaBlocchi_Elemento(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, "", 0, ChiaveTestataDDT)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If


                    ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, "", 0, ChiaveTestataDDT, ValoreDaAggiungere, False)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    'Controllo deriva da ordine : se lo stesso ordine e stato gia caricato sullo stesso ddt x le stesse righe ordine
                    FOrd.ControllaBlocchi_ProdottoRigheOrdine(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, FunzioniOrdiniVendita.PosizioneRiga.Testata, "", ChiaveRigaOrdine, "", 0)
                    If Blocchi(TipoBloccoMov.Commerciale).Count > 0 OrElse Blocchi(TipoBloccoMov.Indefinito).Count > 0 Then
                        Return Blocchi
                    End If

                    ControllaBlocchi_OrdinDDT(DBData, DBDataTran, Blocchi, PosizioneRiga.Testata, ChiaveRigaOrdine, 0, "", "", "", "", ChiaveTestataDDT)


                ' Editing, deleting, billing-flag changes and promotions run only ElementoFidoTR
                ' on the note header, with the amount the caller passes as ValoreDaAggiungere.
                Case "modificariga", "eliminarigaddt", "rendinonfatturabile", "rendifatturabile", "inseriscipromozione"
                    ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, "", 0, ChiaveTestataDDT, ValoreDaAggiungere, False)

                Case "saldarigaordine"
                    ' Settling an order row uses the OrdVen function code, but it still passes the
                    ' note header key ChiaveTestataDDT.
                    ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.OrdVen, PosizioneRiga.Testata, "", 0, ChiaveTestataDDT, ValoreDaAggiungere, False)

                Case "stampadocumento", "anteprimapdf", "archiviapdf", "archiviapdfinviamail", "inviamail", "rigeneradoc", "docarchiviatopdf"
                    ' Printing, PDF, mail and regeneration actions pass 0 as the amount and True.
                    ' The check therefore looks at the current state of the header and adds
                    ' nothing to it.
                    ControllaBlocchi_ElementoFidoTR(DBData, DBDataTran, Blocchi, FunzioniPegasoWeb.BloccoMov_Funzione.DDTVen, PosizioneRiga.Testata, "", 0, ChiaveTestataDDT, 0, True)

            End Select

            ' Reached by the cases that do not return early and by any unmatched Azione.
            Return Blocchi

        Catch ex As Exception

            ' The exception is logged under the current user before the fallback result is built.
            Utility.LogRecord(ex, Login.Utente)
            Dim Blocchi As New Hashtable
            Dim Blocco As New ResultBlk
            Blocco.Messaggi = "er_controllablocchi"
            Dim Messaggi As New ArrayList
            Messaggi.Add(Blocco)
            ' The returned table holds only the Indefinito key. Here its value is an ArrayList
            ' with one ResultBlk whose message key is er_controllablocchi, while on the normal
            ' path every bucket is a Hashtable.
            Blocchi.Add(TipoBloccoMov.Indefinito, Messaggi)

            Return Blocchi
        End Try

    End Function

#End Region

End Class
