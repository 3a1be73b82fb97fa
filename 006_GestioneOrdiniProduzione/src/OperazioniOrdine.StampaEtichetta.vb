' Queues label print jobs for production output and records them in the company database within
' one transaction. The request field modalitastampaetich picks the mode: "versamenti" prints for
' the selected deposits of one order (or of the order behind a weekly load programme), any other
' value prints for a comma-separated list of orders. For each deposit or order the code resolves
' the product, a lot header and a reusable label record. A first pass over the print
' configurations decides which ones are flagged for printing, and a second pass queues rows or
' generated PDF files for them. Writes go through cn and tr, which are committed only after every
' item has been queued, so any exception rolls back the whole batch before the page navigates back
' or shows the error.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports PWReport
Imports TelnoVan
Imports WebWindow
Imports ControlliGrafici

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Metodi"

    ''' <summary>
    ''' Reads everything from Request form fields whose names join a prefix, the deposit or order
    ''' key, the configuration key and the label number with underscores. It commits the
    ''' transaction, then navigates or emits a script.
    ''' </summary>
    Private Sub StampaEtichetta()
        ' cn is the only connection that carries the transaction. Every insert and status update,
        ' and every read that must see rows inserted in this call, is passed cn together with tr.
        Dim cn As New OdbcConnection
        Dim dbRead As New OdbcConnection
        ' Starts as Nothing so the Catch can tell whether a transaction is open. It is set back to
        ' Nothing right after Commit.
        Dim tr As OdbcTransaction = Nothing
        ' A second connection to the same company database, used for lookups that run outside tr:
        ' orders, products, addresses, configurations and sheet formats.
        Dim cn_dc As New OdbcConnection
        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()
            tr = cn.BeginTransaction()
            cn_dc.ConnectionString = Login.DBAziendaString
            cn_dc.Open()

            ' Opened on Login.DBString rather than the company string. It is handed only to the
            ' parameter builder and to the order-label PDF generator.
            dbRead.ConnectionString = Login.DBString
            dbRead.Open()

            ' qta and numrighestampate are shared by both passes and both modes. Each is reset
            ' before every label is read, so no value leaks from one label to the next.
            Dim qta As Decimal = 0
            Dim numrighestampate As Integer = 0
            ' Holds FunzioniStampe.ConfigurazioneStampa items. In deposit mode it is loaded once
            ' per call; in order mode it is reloaded for each order.
            Dim listaconfstampa As ArrayList = Nothing
            Dim objOrdinePrev As FunzioniOrdiniProduzione.OrdineProduzione
            Dim objProgrammaProdPrev As FunzioniOrdiniProduzione.ProgrammaProduzione
            Dim testataLotto As FunzioniControlloQualita.TestataLotto
            Dim labelpallet As FunzioniEtichette.LabelPallet
            Dim isVersamentoAssociatoProgramma As Boolean = False
            ' Collects the keys of the configurations that will really print for the current
            ' deposit or order. It is rebuilt at the start of every item.
            Dim listaCaricoProg As New ArrayList
            Dim objVersamento As FunzioniOrdiniProduzione.VersamentoProduzione
            Dim objArticolo As FunzioniProdotti.Prodotto
            Dim objParametriCQ As FunzioniProdotti.ParametriControlloQualita

            Dim objOrdineVendita As FunzioniOrdiniVendita.TestataOrdineVendita
            Dim objEntita As FunzioniElementi.AnagraficaElementi
            Dim objIndirizzoEntita As FunzioniElementi.AnagraficaIndirizzo
            Dim objEntitaBolla As FunzioniElementi.AnagraficaElementi
            Dim objDestinazione As FunzioniElementi.AnagraficaIndirizzo
            ' Address fields for pallet labels. They stay empty when neither a sales order nor an
            ' order note supplies an address.
            Dim codiceEnt As String = "", ragionesociale As String = "", via As String = "", localita As String = "", cap As String = "", nazione As String = "", pallet As String = "", madeIn As String = ""
            Dim labelPalletLine As New FunzioniEtichette.LabelPallet
            ' Tells the label builders how to treat the pallet ID of the current row. It is reset
            ' to NonDefinito before every row, so a configuration without pallet IDs never
            ' inherits the previous row's action.
            Dim eseguaAzionePalletID As FunzioniEtichette.AzionePalletID = FunzioniEtichette.AzionePalletID.NonDefinito
            Dim pathFilePDF_script As String
            Dim divDati As HtmlControls.HtmlGenericControl
            Dim noteRighe As FunzioniCommenti.Nota

            ' Deposit mode. Any other value, or a missing field, falls through to order mode,
            ' which reads keyordini instead of chiaviversamenti.
            If (Request("modalitastampaetich") IsNot Nothing AndAlso Request("modalitastampaetich").Trim = "versamenti") Then
                ' When called from the weekly load screen, the order key comes from the production
                ' programme named by chiaveprogramma instead of from chiaveordine.
                If (Request("vaia") IsNot Nothing AndAlso Request("vaia").Trim <> "" AndAlso Request("vaia").Trim = "CaricoSettimanale") Then

                    ' A Chiave of zero or less means "not found". The exception text is an error
                    ' code followed by the key that failed, and the Catch shows it to the user.
                    objProgrammaProdPrev = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(cn_dc, Request("chiaveprogramma")) : If objProgrammaProdPrev.Chiave <= 0 Then Throw New Exception("er_RecuperaProgrammaProduzione" & "_" & Request("chiaveprogramma"))
                    objOrdinePrev = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(cn_dc, objProgrammaProdPrev.ChiaveOrdine, True) : If objOrdinePrev.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione" & "_" & objProgrammaProdPrev.ChiaveOrdine)
                Else
                    ' Only one order is handled per call in deposit mode. All deposit keys are
                    ' assumed to belong to it, because product, lot and address are resolved once
                    ' here.
                    objOrdinePrev = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(cn_dc, Request("chiaveordine"), True) : If objOrdinePrev.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione" & "_" & Request("chiaveordine"))
                End If
                ' An empty Codice means the product was not found.
                objArticolo = FunzioniProdotti.PrelevaProdotto(cn_dc, objOrdinePrev.CodiceProdotto) : If objArticolo.Codice = "" Then Throw New Exception("er_PrelevaProdotto" & "_" & objOrdinePrev.CodiceProdotto)
                ' Not checked for failure. A Chiave of zero just means the product has no quality
                ' parameters, so the lot lookup in the deposit loop is skipped and the lot key
                ' stays 0.
                objParametriCQ = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(cn_dc, objArticolo.Codice)


                ' For this one company group and company, and only for warehouse Z1, the shipping
                ' address comes from the first note on the order rather than from a sales order.
                ' The note must be pipe separated as name|street|city|postcode|country, like
                ' "A|B|C|D|E". A note with fewer than five parts is not used.
                ' The entity code is left empty.
                If Login.GruppoAzienda.ToUpper = "VELVORO" AndAlso Login.Azienda = "DORROTO" AndAlso objOrdinePrev.Magazzino.Trim = "Z1" Then
                    ' Only the first note on the order is read; any further notes are ignored.
                    If objOrdinePrev.ListaNote IsNot Nothing AndAlso objOrdinePrev.ListaNote.Count > 0 Then
                        noteRighe = objOrdinePrev.ListaNote(0)
                        ' A note that is blank or has fewer than five parts leaves every address
                        ' field empty and printing carries on.
                        If noteRighe.Nota.Trim <> "" AndAlso noteRighe.Nota.Trim.Contains("|") AndAlso noteRighe.Nota.Split("|").Length >= 5 Then
                            codiceEnt = ""
                            ' Parts beyond the fifth are ignored. For example, "A|B|C|D|E|F" gives
                            ' name A, street B, city C, postcode D and country E, and F is
                            ' dropped.
                            ragionesociale = noteRighe.Nota.Split("|")(0)
                            via = noteRighe.Nota.Split("|")(1)
                            localita = noteRighe.Nota.Split("|")(2)
                            cap = noteRighe.Nota.Split("|")(3)
                            nazione = noteRighe.Nota.Split("|")(4)
                        End If
                    End If
                Else
                    'Recupero i dati di entita e destinazione
                    objOrdineVendita = FunzioniOrdiniVendita.RecuperaTestataOrdineVenditaDaNumOrdine(cn_dc, objOrdinePrev.CodiceCommessa)
                    ' The sales order is found through the production order's CodiceCommessa. If
                    ' it is missing or has no holder, every address field stays empty and printing
                    ' still goes on.
                    If objOrdineVendita.Chiave > 0 AndAlso objOrdineVendita.IntestatarioOriginale.Trim <> "" Then
                        ' A missing holder aborts the whole print and rolls back.
                        objEntita = FunzioniElementi.PrelevaAnagraficaElementi(cn_dc, objOrdineVendita.IntestatarioOriginale, FunzioniElementi.ModalitaRecuperoindirizzi.SoloPredefinito)
                        If objEntita.Codice = "" Then Throw New Exception("er_PrelevaAnagraficaElemento_" & objOrdineVendita.IntestatarioOriginale)

                        ' A blank IndirizzoAlternativo uses the holder's first loaded address. A
                        ' non-blank value must be an integer: Integer.Parse throws on anything
                        ' else, and that also aborts and rolls back.
                        If objOrdineVendita.IndirizzoAlternativo.Trim <> "" AndAlso Integer.Parse(objOrdineVendita.IndirizzoAlternativo) > 0 Then
                            objDestinazione = FunzioniElementi.PrelevaAnagraficaIndirizzo(cn_dc, objOrdineVendita.IndirizzoAlternativo)
                            If objDestinazione.Codice <= 0 Then Throw New Exception("er_IndirizzoAlternativo_" & objOrdineVendita.IndirizzoAlternativo)
                            ' When the alternative address belongs to another entity, that entity
                            ' is loaded, and its code and name replace the holder's on the label.
                            If objDestinazione.Elemento <> objOrdineVendita.IntestatarioOriginale Then
                                objEntitaBolla = FunzioniElementi.PrelevaAnagraficaElementi(cn_dc, objDestinazione.Elemento, 0)
                                If objEntitaBolla.Codice = "" Then Throw New Exception("er_ClienteAlternativoSpedizione")
                            End If
                        Else
                            If objEntita.Indirizzi.Count > 0 Then
                                objDestinazione = objEntita.Indirizzi(0)
                            End If
                        End If
                        ' The delivery entity wins when one was loaded; otherwise the order holder
                        ' supplies the code and company name.
                        If objEntitaBolla.Codice <> "" Then
                            codiceEnt = objEntitaBolla.Codice
                            ragionesociale = objEntitaBolla.RagioneSociale
                        Else
                            codiceEnt = objEntita.Codice
                            ragionesociale = objEntita.RagioneSociale
                        End If
                        ' Street, city and postcode are copied only when a destination with a
                        ' positive code was found.
                        If objDestinazione.Codice > 0 Then
                            via = objDestinazione.Via
                            localita = objDestinazione.Localita
                            cap = objDestinazione.CAP
                            ' The country is stored as a numeric code. It is turned into its
                            ' description through the an_nazioni table; a country of 0 leaves
                            ' nazione empty.
                            If objDestinazione.Nazione > 0 Then
                                nazione = Utility.GetCodeValue(cn_dc, "an_nazioni", objDestinazione.Nazione.ToString.Trim, "CODICE", "DESCRIZIONE")
                            End If
                        End If
                    End If
                End If

                ' Configurations are filtered by label type for production deposits, product,
                ' holder country and code, the current user, and the optional format and printer
                ' filters from the form.
                listaconfstampa = FunzioniStampe.RecuperaConfigurazioni(cn_dc,
                                                                    FunzioniStampe.Tipologia.ETICHETTE_VERSAMENTI_PRODUZIONE,
                                                                    "",
                                                                    objArticolo.Codice,
                                                                    objEntita.Nazione,
                                                                    objEntita.Codice,
                                                                    Login.Utente,
                                                                    Request("findformato"),
                                                                    Request("findstampante"))
                ' Each selected deposit is processed in turn, all inside the same transaction. A
                ' failure on any deposit undoes the ones already queued. A missing
                ' chiaviversamenti field raises an exception that ends in rollback.
                For Each chiaveVersamentoSel As String In Request("chiaviversamenti").Trim.ToString.Split(",")
                    ' Counts the rows printed for this deposit across all configurations and
                    ' labels. Added to progrEtichetta it gives each label its number: with
                    ' progrEtichetta 10, three rows are numbered 11, 12 and 13.
                    Dim progrrigaprec As Integer = 0
                    listaCaricoProg = New ArrayList

                    ' Each deposit key must resolve; an unknown key stops the whole batch.
                    objVersamento = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(cn_dc, chiaveVersamentoSel) : If objVersamento.Chiave <= 0 Then Throw New Exception("er_RecuperaVersamentoProduzione" & "_" & chiaveVersamentoSel)
                    Dim testatalottoEstraibile As Integer = 0
                    Dim progrEtichetta As Integer = 0
                    ' A lot is needed only when the product has quality parameters with
                    ' traceability or entry control. Otherwise testatalottoEstraibile stays 0 and
                    ' labels are looked up for lot 0.
                    If objParametriCQ.Chiave > 0 AndAlso (objParametriCQ.Tracciabilita OrElse objParametriCQ.controllaIngresso) Then
                        ' A Nothing result is a lookup failure; an empty list just means no lot
                        ' has this order as origin.
                        Dim testateLotti As ArrayList = FunzioniControlloQualita.RecuperaTestateLottiDaOrigine(cn_dc, _
                                                                                         FunzioniControlloQualita.TipoRiferimentoOrigineLotto.ORIGINE_ORDINE_PRODUZIONE, _
                                                                                         0, objOrdinePrev.Chiave)
                        If testateLotti Is Nothing Then Throw New Exception("er_RecuperaTestateLottiDaOrigine_KOrd_" & objOrdinePrev.Chiave)
                        If testateLotti.Count > 0 Then
                            ' When several lot headers share the order as origin, the first one
                            ' returned is used.
                            testatalottoEstraibile = testateLotti(0).chiave
                        End If
                        If testatalottoEstraibile = 0 Then
                            testataLotto = Nothing
                            ' Fallback: a supplier production lot whose external lot number equals
                            ' the production order number.
                            testataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(cn_dc, objArticolo.Codice, FunzioniControlloQualita.TipoLotto.LOTTO_PRODUZIONE_FORNITORE, objOrdinePrev.NumeroOrdine, "")
                            If testataLotto.Chiave > 0 Then
                                testatalottoEstraibile = testataLotto.Chiave
                            End If
                        End If

                        ' In deposit mode a traced product with no lot cannot be labelled, and the
                        ' batch is aborted. Order mode may create the lot instead.
                        If testatalottoEstraibile = 0 Then
                            Throw New Exception("ER_NO_LOTTO_VERSAMENTO")
                        End If

                    End If

                    Dim chiaveEtich As Integer = 0
                    ' Read on cn inside tr so that a label inserted earlier in this same call is
                    ' found again.
                    Dim l_listaEtichetteProdotto As ArrayList = FunzioniEtichette.RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(cn, tr, testatalottoEstraibile, objArticolo.Codice)
                    If l_listaEtichetteProdotto Is Nothing Then Throw New Exception("er_RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif" & "_" & testatalottoEstraibile & "_" & objArticolo.Codice)
                    If l_listaEtichetteProdotto.Count > 0 Then
                        Dim objEtich As FunzioniEtichette.Etichetta
                        ' Only the first label record is taken. Its key and progressive are reused
                        ' for every row of this deposit, so numbering continues from the stored
                        ' progressive.
                        For Each eti As FunzioniEtichette.Etichetta In l_listaEtichetteProdotto
                            objEtich = eti
                            chiaveEtich = objEtich.Chiave
                            progrEtichetta = objEtich.Progressivo
                            Exit For

                        Next

                    End If


                    ' First pass. It prints nothing and only decides which configurations are
                    ' selected. A configuration qualifies when its stampa flag is true and at
                    ' least one of its labels has a row count above zero.
                    If listaconfstampa IsNot Nothing AndAlso listaconfstampa IsNot DBNull.Value AndAlso listaconfstampa.Count > 0 Then
                        For Each confstamp As FunzioniStampe.ConfigurazioneStampa In listaconfstampa
                            ' numetichtostamp must be present and numeric for every configuration
                            ' returned, even unselected ones. Integer.Parse throws on a missing or
                            ' non-numeric value and the batch is rolled back.
                            Dim numetichette As Integer = Integer.Parse(Request("numetichtostamp_" & objVersamento.Chiave & "_" & confstamp.Chiave))
                            For numetichcorrente As Integer = 1 To numetichette
                                numrighestampate = 0
                                ' Field names combine the deposit, the configuration and the label
                                ' number. For deposit 15, configuration 3 and label 2 the row
                                ' count is read from "qtaetich_15_3_2"; a blank value leaves the
                                ' count at 0.
                                If Request("qtaetich_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente) IsNot Nothing AndAlso Request("qtaetich_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim <> "" Then numrighestampate = Integer.Parse(Request("qtaetich_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente))

                                If numrighestampate > 0 Then

                                    ' Boolean.Parse accepts "True" or "False" in any letter case
                                    ' and throws on any other non-blank text.
                                    If Request("stampa_" & objVersamento.Chiave & "_" & confstamp.Chiave) IsNot Nothing AndAlso Request("stampa_" & objVersamento.Chiave & "_" & confstamp.Chiave).Trim <> "" AndAlso Boolean.Parse(Request("stampa_" & objVersamento.Chiave & "_" & confstamp.Chiave).Trim) Then
                                        ' A configuration with several qualifying labels is
                                        ' recorded once.
                                        If Not listaCaricoProg.Contains(confstamp.Chiave) Then listaCaricoProg.Add(confstamp.Chiave)
                                    End If

                                End If
                            Next

                        Next
                    End If
                    ' When nothing qualifies, the deposit is skipped entirely: no label record is
                    ' created and it is not marked as printed.
                    If listaCaricoProg.Count > 0 Then

                        ' A label record is created only when there is something to print and none
                        ' exists yet, so repeated prints of the same lot share one record.
                        If chiaveEtich <= 0 Then
                            chiaveEtich = FunzioniEtichette.InserisciEtichetta(cn, tr, FunzioniEtichette.TipoEtichetta.ETICHETTA_LOTTO, _
                                                 objArticolo.Codice, testatalottoEstraibile, "NR", 0, FunzioniEtichette.TipoRiferimento.VERSAMENTO_PRODUZIONE, _
                                                   0, objOrdinePrev.Chiave, "")

                            ' A key of zero or less means the insert failed.
                            If chiaveEtich <= 0 Then Throw New Exception("er_inserisciEtichetta_KOrdineProd_" & objOrdinePrev.Chiave)
                        End If

                        If listaconfstampa IsNot Nothing AndAlso listaconfstampa IsNot DBNull.Value AndAlso listaconfstampa.Count > 0 Then
                            Dim objFormato As New FunzioniStampe.FormatoFoglio
                            ' Caches sheet formats by trimmed format code, so each format is read
                            ' once per deposit even when several configurations share it.
                            Dim hashConfstampa As New Hashtable
                            For Each confstamp As FunzioniStampe.ConfigurazioneStampa In listaconfstampa
                                If hashConfstampa.ContainsKey(confstamp.Formato.Trim) = False Then
                                    hashConfstampa.Add(confstamp.Formato.Trim, FunzioniStampe.RecuperaFormatoFoglio(cn_dc, confstamp.Formato.Trim))
                                End If
                                ' The format check runs for every configuration, selected or not.
                                ' An unknown format aborts the batch.
                                objFormato = hashConfstampa(confstamp.Formato.Trim)
                                If objFormato.Codice.Trim = "" Then Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & confstamp.Chiave)

                                'Totalizzo le etichette
                                If listaCaricoProg.Contains(confstamp.Chiave) Then
                                    ' Second pass, only for selected configurations. Each label
                                    ' number from 1 to numetichtostamp is revisited with its
                                    ' quantity and row count.
                                    Dim numeroTotEtich As Integer = Integer.Parse(Request("numetichtostamp_" & objVersamento.Chiave & "_" & confstamp.Chiave))
                                    For numetichcorrente As Integer = 1 To numeroTotEtich
                                        qta = 0 : numrighestampate = 0
                                        If Request("qtanew_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente) IsNot Nothing AndAlso Request("qtanew_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim <> "" Then
                                            ' A comma is replaced by a point before parsing with
                                            ' FormatoDecimali, so "12,5" is passed as "12.5". A
                                            ' blank qtanew leaves qta at 0.
                                            qta = Decimal.Parse(Request("qtanew_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Replace(",", "."), FormatoDecimali)
                                        End If
                                        If Request("qtaetich_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente) IsNot Nothing AndAlso Request("qtaetich_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim <> "" Then numrighestampate = Integer.Parse(Request("qtaetich_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente))
                                        ' A label is queued only when both its quantity and its
                                        ' row count are positive. A label with quantity 5 and 0
                                        ' rows is skipped, and so is one with 3 rows and no
                                        ' quantity.
                                        If qta > 0 AndAlso numrighestampate > 0 Then
                                            ' The sheet format's label software decides whether
                                            ' rows are queued one by one, as a single multi-copy
                                            ' entry, or as generated PDF files.
                                            Select Case objFormato.Software
                                                Case FunzioniStampe.SoftwareEtichetta.SATO

                                                    ' Queues one entry per row, each with its own
                                                    ' parameter string, so every row carries its own
                                                    ' label number and pallet action.
                                                    For numriga As Integer = 0 To numrighestampate - 1
                                                        progrrigaprec = progrrigaprec + 1
                                                        madeIn = ""
                                                        labelPalletLine = Nothing
                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.NonDefinito
                                                        ' Pallet action mapping. "use" with a blank pallet
                                                        ' ID prints without storing a pallet; "use" with an
                                                        ' ID reuses that pallet; "ins" stores a new one. Any
                                                        ' other value leaves NonDefinito.
                                                        If confstamp.UtilizzaPalletID Then
                                                            'palletidve
                                                            Select Case Request("azpalletid_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim
                                                                Case "use"
                                                                    If Request("palletid_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim = "" Then
                                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaSenzaInserimento
                                                                    Else
                                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaConUtilizzoOggettoEsistente
                                                                    End If
                                                                Case "ins"
                                                                    eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaConInserimento
                                                            End Select
                                                        End If
                                                        Dim parametriAggiuntivi As String = ""
                                                        ' Fills parametriAggiuntivi with the field values
                                                        ' printed on this row. The row number and the label
                                                        ' progressive are passed apart, not summed.
                                                        If Not FunzioniStampe.CostruisciParametriStampa(dbRead,
                                                                     cn,
                                                                     tr,
                                                                     objOrdinePrev,
                                                                     objVersamento,
                                                                     Nothing, Nothing, Nothing,
                                                                     objArticolo,
                                                                     qta,
                                                                     testatalottoEstraibile,
                                                                     eseguaAzionePalletID,
                                                                     Request("palletid_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim,
                                                                     False,
                                                                     "GestioneOrdiniProduzione",
                                                                     progrrigaprec, progrEtichetta, parametriAggiuntivi) Then Throw New Exception("er_CostruisciParametriStampa_" & chiaveVersamentoSel)
                                                        ' One queue row per printed row: quantity qta, the
                                                        ' deposit key as reference, the configuration key
                                                        ' and a single copy. It is linked to the shared
                                                        ' label record.
                                                        If Not FunzioniStampe.InserisciDocumentoDaStampare(cn, tr,
                                                                                               "",
                                                                                               confstamp.Stampante,
                                                                                               "",
                                                                                               0,
                                                                                               FunzioniStampe.Tipologia.ETICHETTE_VERSAMENTI_PRODUZIONE,
                                                                                               qta,
                                                                                               objVersamento.Chiave,
                                                                                               confstamp.Chiave,
                                                                                               1, chiaveEtich, confstamp.CodaStampa, confstamp.IncrementaEtich,
                                                                                               parametriAggiuntivi) Then Throw New Exception("er_InserisciDocumentoDaStampare_" & chiaveVersamentoSel)

                                                        ' When the configuration increments labels, the
                                                        ' label record's printed count rises by one for each
                                                        ' queued row.
                                                        If confstamp.IncrementaEtich Then
                                                            If Not FunzioniEtichette.SettaEtichetteStampate(cn, tr, chiaveEtich, 1) Then Throw New Exception("er_SettaEtichetteStampate_" & chiaveEtich)
                                                        End If

                                                    Next

                                                ' Queues a single entry that asks for
                                                ' numrighestampate copies with no parameter string.
                                                ' For 4 rows it writes one row with 4 copies instead
                                                ' of four rows.
                                                Case FunzioniStampe.SoftwareEtichetta.HOROMA
                                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(cn, tr,
                                                                                           "",
                                                                                           confstamp.Stampante,
                                                                                           "",
                                                                                           0,
                                                                                           FunzioniStampe.Tipologia.ETICHETTE_VERSAMENTI_PRODUZIONE,
                                                                                           qta,
                                                                                           objVersamento.Chiave,
                                                                                           confstamp.Chiave,
                                                                                           numrighestampate, chiaveEtich, confstamp.CodaStampa, confstamp.IncrementaEtich,
                                                                                           "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & objVersamento.Chiave)

                                                Case FunzioniStampe.SoftwareEtichetta.SCRIPT

                                                ' For each row this resolves the pallet, stores a
                                                ' pallet label, generates a PDF and queues the file
                                                ' for the configured printer.
                                                Case FunzioniStampe.SoftwareEtichetta.PDF
                                                    For numriga As Integer = 0 To numrighestampate - 1
                                                        progrrigaprec = progrrigaprec + 1
                                                        labelPalletLine = Nothing
                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.NonDefinito
                                                        ' pallet and madeIn are cleared per row, so a
                                                        ' configuration without pallet IDs never carries
                                                        ' over the previous row's pallet.
                                                        pallet = ""
                                                        madeIn = ""
                                                        If confstamp.UtilizzaPalletID Then
                                                            'palletidve
                                                            Select Case Request("azpalletid_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim
                                                                Case "use"
                                                                    If Request("palletid_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim = "" Then
                                                                        ' A new pallet ID comes from a counter keyed by the
                                                                        ' order's warehouse, and the warehouse code becomes
                                                                        ' the origin printed as made-in.
                                                                        pallet = FunzioniEtichette.CalcolaContatorePalletID(objOrdinePrev.Magazzino)
                                                                        madeIn = objOrdinePrev.Magazzino.Trim
                                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaSenzaInserimento
                                                                    Else
                                                                        ' An existing pallet ID must be found; its stored ID
                                                                        ' and origin are reused as they are.
                                                                        labelpallet = FunzioniEtichette.RecuperaLabelPallet(cn_dc, Request("palletid_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim)
                                                                        If labelpallet.Chiave <= 0 Then Throw New Exception("er_RecuperaLabelPallet_" & Request("palletid_" & objVersamento.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente))
                                                                        pallet = labelpallet.PalletID
                                                                        madeIn = labelpallet.MadeIn
                                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaConUtilizzoOggettoEsistente
                                                                    End If
                                                                Case "ins"
                                                                    pallet = FunzioniEtichette.CalcolaContatorePalletID(objOrdinePrev.Magazzino)
                                                                    madeIn = objOrdinePrev.Magazzino.Trim
                                                                    eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaConInserimento
                                                            End Select
                                                            ' With pallet IDs enabled, every row must end with a
                                                            ' pallet ID. This also stops an azpalletid value
                                                            ' other than "use" or "ins", which leaves pallet
                                                            ' empty.
                                                            If pallet.Trim = "" Then Throw New Exception("er_palletidvuoto")
                                                            ' Stores the pallet label with the row's label
                                                            ' number and the address resolved earlier. With
                                                            ' progrEtichetta 10 and the third row, the number is
                                                            ' 13.
                                                            If FunzioniEtichette.InserisciLabelPallet(cn, tr, objArticolo.Codice, testatalottoEstraibile, objVersamento.Chiave, progrrigaprec + progrEtichetta, qta, pallet, madeIn,
                                                               codiceEnt, ragionesociale, via, localita, cap, nazione, eseguaAzionePalletID, "GestioneOrdiniProduzione", Login.Utente) <= 0 Then Throw New Exception("er_InserisciLabelPallet_" & pallet)
                                                        End If

                                                        Dim nomeFilePDF As String = ""
                                                        ' The format code picks the generator: the
                                                        ' order-label format has its own report class, and
                                                        ' every other format goes through the generic report
                                                        ' engine with the format's template file.
                                                        Select Case confstamp.Formato
                                                            Case "ETICHETTAORDINE"
                                                                Dim objEtichetta As VELVORO_EtichettaOrdine
                                                                objEtichetta = New VELVORO_EtichettaOrdine(Login)
                                                                ' nomeFilePDF is filled by the generator; an empty
                                                                ' name after the call is taken as failure.
                                                                objEtichetta.GeneraReportPDF_VELVORO(cn_dc, dbRead,
                                                                                                  Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"),
                                                                                                  nomeFilePDF, _
                                                                                                  objOrdinePrev, objVersamento, Nothing, Nothing, Nothing, objArticolo, _
                                                                                                  qta, progrrigaprec + progrEtichetta, testatalottoEstraibile, pallet, False, "GestioneOrdiniProduzione")
                                                                If nomeFilePDF.Trim = "" Then
                                                                    Throw New Exception("er_GeneraReportPDF_VELVORO_" & objVersamento.Chiave)
                                                                End If
                                                            Case Else
                                                                Dim parametriAggiuntivi As String = ""
                                                                ' This builds the same parameter string as the
                                                                ' per-row case, but always with no pallet action and
                                                                ' no pallet ID.
                                                                If Not FunzioniStampe.CostruisciParametriStampa(dbRead,
                                                                             cn,
                                                                             tr,
                                                                             objOrdinePrev,
                                                                             objVersamento,
                                                                             Nothing, Nothing, Nothing,
                                                                             objArticolo,
                                                                             qta,
                                                                             testatalottoEstraibile,
                                                                             FunzioniEtichette.AzionePalletID.NonDefinito,
                                                                             "",
                                                                             False,
                                                                             "GestioneProdotti",
                                                                             progrrigaprec, progrEtichetta, parametriAggiuntivi) Then Throw New Exception("er_CostruisciParametriStampa_" & objArticolo.Codice)

                                                                Dim hashparameters As New Hashtable
                                                                ' The parameter string reaches the report engine
                                                                ' through the "parametristampa" key.
                                                                hashparameters.Add("parametristampa", parametriAggiuntivi)

                                                                Dim objReport As New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                                                                ' In VB + binds tighter than &, so the number is
                                                                ' summed before joining. For product ABC, row 3 and
                                                                ' progressive 10 the name is "EtichProd_ABC_13".
                                                                nomeFilePDF = objReport.GeneraPDF(PWReport.PWReport.TipoStampa.EtichettaProdotto,
                                                                      objFormato.NomeFile,
                                                                         Login.Lingua,
                                                                         Login.NazioneAzienda,
                                                                          chiaveEtich, "EtichProd_" & objArticolo.Codice & "_" & progrrigaprec + progrEtichetta,
                                                                          False, hashparameters)

                                                                ' An empty or missing file name from the report
                                                                ' engine aborts the batch.
                                                                If (nomeFilePDF Is Nothing) OrElse (nomeFilePDF.Trim = "") Then Throw New Exception("er_GeneraPDF_EtichProd_ELLADEX")

                                                        End Select


                                                        ' Each PDF is queued as one entry with quantity 1
                                                        ' and one copy, referencing the deposit key. The
                                                        ' label's printed count is raised as in the per-row
                                                        ' case.
                                                        If nomeFilePDF <> "" Then
                                                            If Not FunzioniStampe.InserisciDocumentoDaStampare(cn, tr,
                                                                                                                   nomeFilePDF,
                                                                                                                   confstamp.Stampante,
                                                                                                                   "",
                                                                                                                   0,
                                                                                                                   FunzioniStampe.Tipologia.ETICHETTE_VERSAMENTI_PRODUZIONE,
                                                                                                                   1,
                                                                                                                   chiaveVersamentoSel,
                                                                                                                   confstamp.Chiave,
                                                                                                                   1, chiaveEtich, confstamp.CodaStampa, confstamp.IncrementaEtich,
                                                                                                                   "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & chiaveVersamentoSel)

                                                            If confstamp.IncrementaEtich Then
                                                                If Not FunzioniEtichette.SettaEtichetteStampate(cn, tr, chiaveEtich, 1) Then Throw New Exception("er_SettaEtichetteStampate_" & chiaveEtich)
                                                            End If
                                                        End If
                                                    Next
                                                Case Else


                                            End Select
                                        End If
                                    Next

                                End If


                            Next


                        End If

                        ' Only deposits that had at least one selected configuration reach this
                        ' point and are marked as printed, inside the same transaction.
                        If Not FunzioniOrdiniProduzione.ImpostaStatoStampatoVersamentoOrdPrz(cn, tr, objVersamento.Chiave, True) Then Throw New Exception("er_ImpostaStatoStampatoVersamentoOrdPrz_" & objVersamento.Chiave)

                    End If

                Next


            Else
                ' Order mode. Blank entries and the literal text "null" are skipped, so
                ' "12,,null,15" processes orders 12 and 15.
                Dim arrchiaviord() As String = Request("keyordini").Trim.Split(",")
                For Each chiaveordine As String In arrchiaviord
                    If chiaveordine.Trim = "" OrElse chiaveordine.Trim = "null" Then Continue For
                    ' Numbering and selected configurations restart for every order.
                    Dim progrrigaprec As Integer = 0
                    listaCaricoProg = New ArrayList


                    objOrdinePrev = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(cn_dc, chiaveordine, False) : If objOrdinePrev.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione" & "_" & chiaveordine)
                    objArticolo = FunzioniProdotti.PrelevaProdotto(cn_dc, objOrdinePrev.CodiceProdotto) : If objArticolo.Codice = "" Then Throw New Exception("er_PrelevaProdotto" & "_" & objOrdinePrev.CodiceProdotto)
                    objParametriCQ = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(cn_dc, objArticolo.Codice)
                    ' The entity used to filter configurations is taken from the production order
                    ' itself rather than from a sales order.
                    objEntitaBolla = FunzioniElementi.PrelevaAnagraficaElementiDaOrdineProduzione(cn_dc, Nothing, objOrdinePrev)
                    Dim testatalottoEstraibile As Integer = 0

                    ' Same lot search as in deposit mode: first by origin, then by external lot
                    ' number equal to the order number.
                    If objParametriCQ.Chiave > 0 AndAlso (objParametriCQ.Tracciabilita OrElse objParametriCQ.controllaIngresso) Then
                        Dim testateLotti As ArrayList = FunzioniControlloQualita.RecuperaTestateLottiDaOrigine(cn_dc, _
                                                                                         FunzioniControlloQualita.TipoRiferimentoOrigineLotto.ORIGINE_ORDINE_PRODUZIONE, _
                                                                                         0, objOrdinePrev.Chiave)
                        If testateLotti Is Nothing Then Throw New Exception("er_RecuperaTestateLottiDaOrigine_KOrd_" & objOrdinePrev.Chiave)
                        If testateLotti.Count > 0 Then
                            testatalottoEstraibile = testateLotti(0).chiave
                        End If
                        If testatalottoEstraibile = 0 Then
                            testataLotto = Nothing
                            testataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(cn_dc, objArticolo.Codice, FunzioniControlloQualita.TipoLotto.LOTTO_PRODUZIONE_FORNITORE, objOrdinePrev.NumeroOrdine, "")
                            If testataLotto.Chiave > 0 Then
                                testatalottoEstraibile = testataLotto.Chiave
                            End If
                        End If
                        If testatalottoEstraibile = 0 Then
                            ' When no lot exists, one is created only if quality control in
                            ' production is on for the product. Otherwise the lot key stays 0 and
                            ' printing goes on without a lot.
                            If objParametriCQ.ControlloQualita_InProduzione Then
                                Dim lottointerno As String = ""
                                Dim trovatodizionario As Boolean = False
                                ' The internal lot number equals the order number only when the
                                ' parameter USANUMORDPCOMENUMLOTTO is present and true; otherwise
                                ' it is left empty. A non-boolean value throws.
                                If ListaParametri.ContainsKey("USANUMORDPCOMENUMLOTTO") AndAlso Boolean.Parse(ListaParametri.Item("USANUMORDPCOMENUMLOTTO")) Then
                                    trovatodizionario = True
                                End If
                                If trovatodizionario Then
                                    lottointerno = objOrdinePrev.NumeroOrdine
                                End If
                                ' The new lot takes the order's product, warehouse and quantity,
                                ' today's date as an eight-digit yyyyMMdd integer, and the
                                ' production order as its origin.
                                Dim chiaveTestata As Integer = FunzioniControlloQualita.InserisciTestataLotto(cn, tr, FunzioniControlloQualita.TipoLotto.LOTTO_PRODUZIONE_FORNITORE, objOrdinePrev.NumeroOrdine, "", _
                                                                                               objOrdinePrev.CodiceProdotto, objOrdinePrev.Magazzino, CInt(Date.Now.ToString("yyyyMMdd")), 0, objOrdinePrev.Quantita, FunzioniControlloQualita.TipoRiferimentoOrigineLotto.ORIGINE_ORDINE_PRODUZIONE, _
                                                                                               0, objOrdinePrev.Chiave, lottointerno)
                                If chiaveTestata <= 0 Then Throw New Exception("er_InserisciTestataLotto")
                                ' Read back on cn inside tr, the connection that inserted it, to
                                ' get the lot numbers that were stored.
                                Dim objTestata As FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLotto(cn, tr, chiaveTestata)
                                If objTestata.Chiave <= 0 Then Throw New Exception("er_objTestata_" & chiaveTestata)
                                ' A stock row is opened for the new lot with the same internal and
                                ' external numbers and warehouse.
                                Dim chiaveGiacenza As Integer = FunzioniControlloQualita.InserisciGiacenzaLotto(cn, tr, chiaveTestata, FunzioniControlloQualita.TipoLotto.LOTTO_PRODUZIONE_FORNITORE, objTestata.LottoInterno, _
                                            objTestata.LottoEsterno, objOrdinePrev.CodiceProdotto, objOrdinePrev.Magazzino)
                                If chiaveGiacenza <= 0 Then Throw New Exception("er_InserisciGiacenzaLotto")
                                testatalottoEstraibile = objTestata.Chiave
                            End If
                        End If
                    End If


                    Dim chiaveEtich As Integer = 0
                    Dim progreEtich As Integer = 0
                    ' Looked up after any lot creation, so a freshly created lot simply yields an
                    ' empty list and a new label record below.
                    Dim l_listaEtichetteProdotto As ArrayList = FunzioniEtichette.RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(cn, tr, testatalottoEstraibile, objArticolo.Codice)
                    If l_listaEtichetteProdotto Is Nothing Then Throw New Exception("er_RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif" & "_" & testatalottoEstraibile & "_" & objArticolo.Codice)
                    If l_listaEtichetteProdotto.Count > 0 Then
                        Dim objEtich As FunzioniEtichette.Etichetta
                        For Each eti As FunzioniEtichette.Etichetta In l_listaEtichetteProdotto
                            objEtich = eti
                            chiaveEtich = objEtich.Chiave
                            progreEtich = objEtich.Progressivo
                            Exit For

                        Next

                    End If

                    ' Loaded per order because product and entity change from order to order; the
                    ' label type is the supplier production lot.
                    listaconfstampa = FunzioniStampe.RecuperaConfigurazioni(cn_dc,
                                                                    FunzioniStampe.Tipologia.ETICHETTE_LOTTO_PRODUZIONE_FORNITORE,
                                                                    "",
                                                                    objArticolo.Codice,
                                                                    objEntitaBolla.Nazione,
                                                                    objEntitaBolla.Codice,
                                                                    Login.Utente,
                                                                    Request("findformato"),
                                                                    Request("findstampante"))

                    If listaconfstampa IsNot Nothing AndAlso listaconfstampa IsNot DBNull.Value AndAlso listaconfstampa.Count > 0 Then
                        For Each confstamp As FunzioniStampe.ConfigurazioneStampa In listaconfstampa

                            ' Form fields are keyed by the order key here instead of a deposit
                            ' key, e.g. "numetichtostamp_12_3" for order 12 and configuration 3.
                            Dim numetichette As Integer = Integer.Parse(Request("numetichtostamp_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave))

                            For numetichcorrente As Integer = 1 To numetichette
                                numrighestampate = 0
                                ' As in deposit mode, a blank row count leaves the label out of
                                ' the selection.
                                If Request("qtaetich_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente) IsNot Nothing AndAlso Request("qtaetich_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim <> "" Then numrighestampate = Integer.Parse(Request("qtaetich_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente))

                                If numrighestampate > 0 Then

                                    If Request("stampa_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave) IsNot Nothing AndAlso Request("stampa_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave).Trim <> "" AndAlso Boolean.Parse(Request("stampa_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave).Trim) Then
                                        If Not listaCaricoProg.Contains(confstamp.Chiave) Then listaCaricoProg.Add(confstamp.Chiave)
                                    End If

                                End If
                            Next


                        Next
                    End If

                    ' An order with no selected configuration gets no label record and is not
                    ' marked as printed.
                    If listaCaricoProg.Count > 0 Then
                        If chiaveEtich <= 0 Then
                            chiaveEtich = FunzioniEtichette.InserisciEtichetta(cn, tr, FunzioniEtichette.TipoEtichetta.ETICHETTA_LOTTO, _
                                                 objArticolo.Codice, testatalottoEstraibile, "NR", 0, FunzioniEtichette.TipoRiferimento.VERSAMENTO_PRODUZIONE, _
                                                   0, objOrdinePrev.Chiave, "")

                            If chiaveEtich <= 0 Then Throw New Exception("er_inserisciEtichetta_KOrdineProd_" & objOrdinePrev.Chiave)
                        End If


                        ' The order is marked as printed before its labels are queued. A later
                        ' failure rolls this back together with everything else.
                        If Not FunzioniOrdiniProduzione.ImpostaStatoStampatoOrdPrz(cn, tr, objOrdinePrev.Chiave, True) Then Throw New Exception("er_ImpostaStatoStampatoOrdPrz_" & objOrdinePrev.Chiave)

                        If listaconfstampa IsNot Nothing AndAlso listaconfstampa IsNot DBNull.Value AndAlso listaconfstampa.Count > 0 Then
                            Dim objFormato As New FunzioniStampe.FormatoFoglio
                            Dim hashConfstampa As New Hashtable
                            For Each confstamp As FunzioniStampe.ConfigurazioneStampa In listaconfstampa
                                If hashConfstampa.ContainsKey(confstamp.Formato.Trim) = False Then
                                    hashConfstampa.Add(confstamp.Formato.Trim, FunzioniStampe.RecuperaFormatoFoglio(cn_dc, confstamp.Formato.Trim))
                                End If
                                ' As in deposit mode, each format is fetched once per order and
                                ' must exist for every configuration.
                                objFormato = hashConfstampa(confstamp.Formato.Trim)
                                If objFormato.Codice.Trim = "" Then Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & confstamp.Chiave)
                                If listaCaricoProg.Contains(confstamp.Chiave) Then
                                    Dim numeroTotEtich As Integer = Integer.Parse(Request("numetichtostamp_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave))
                                    For numetichcorrente As Integer = 1 To numeroTotEtich
                                        qta = 0 : numrighestampate = 0
                                        If Request("qtanew_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente) IsNot Nothing AndAlso Request("qtanew_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim <> "" Then
                                            ' A comma in the quantity is read as the decimal
                                            ' separator, as in deposit mode.
                                            qta = Decimal.Parse(Request("qtanew_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Replace(",", "."), FormatoDecimali)
                                        End If
                                        If Request("qtaetich_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente) IsNot Nothing AndAlso Request("qtaetich_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim <> "" Then numrighestampate = Integer.Parse(Request("qtaetich_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente))
                                        If qta > 0 AndAlso numrighestampate > 0 Then
                                            Select Case objFormato.Software

                                                ' One entry with numrighestampate copies. When the
                                                ' configuration increments labels, the printed count
                                                ' rises by one per entry, not per copy: 4 rows give
                                                ' one entry and +1.
                                                Case FunzioniStampe.SoftwareEtichetta.HOROMA
                                                    If Not FunzioniStampe.InserisciDocumentoDaStampare(cn, tr,
                                                                                           "",
                                                                                           confstamp.Stampante,
                                                                                           "",
                                                                                           0,
                                                                                           FunzioniStampe.Tipologia.ETICHETTE_LOTTO_PRODUZIONE_FORNITORE,
                                                                                           qta,
                                                                                           objOrdinePrev.Chiave,
                                                                                           confstamp.Chiave,
                                                                                           numrighestampate, chiaveEtich, confstamp.CodaStampa, confstamp.IncrementaEtich,
                                                                                           "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & objOrdinePrev.Chiave)

                                                    If confstamp.IncrementaEtich Then
                                                        If Not FunzioniEtichette.SettaEtichetteStampate(cn, tr, chiaveEtich, 1) Then Throw New Exception("er_SettaEtichetteStampate_" & chiaveEtich)
                                                    End If
                                                Case FunzioniStampe.SoftwareEtichetta.SATO
                                                    ' One queue row per printed row; progrrigaprec
                                                    ' numbers the rows across all labels of this order.
                                                    For numriga As Integer = 0 To numrighestampate - 1
                                                        progrrigaprec = progrrigaprec + 1
                                                        labelPalletLine = Nothing
                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.NonDefinito
                                                        madeIn = ""
                                                        If confstamp.UtilizzaPalletID Then
                                                            'palletidve
                                                            Select Case (Request("azpalletid_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente) & "").Trim
                                                                Case "use"
                                                                    If Request("palletid_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente).Trim = "" Then
                                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaSenzaInserimento
                                                                    Else
                                                                        eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaConUtilizzoOggettoEsistente
                                                                    End If
                                                                Case "ins"
                                                                    eseguaAzionePalletID = FunzioniEtichette.AzionePalletID.StampaConInserimento
                                                            End Select
                                                        End If

                                                        Dim parametriAggiuntivi As String = ""
                                                        ' Built with the order's own label progressive,
                                                        ' progreEtich, and the same pallet action rules as
                                                        ' in deposit mode.
                                                        If Not FunzioniStampe.CostruisciParametriStampa(dbRead,
                                                                     cn,
                                                                     tr,
                                                                     objOrdinePrev,
                                                                     objVersamento,
                                                                     Nothing, Nothing, Nothing,
                                                                     objArticolo,
                                                                     qta,
                                                                     testatalottoEstraibile,
                                                                     eseguaAzionePalletID,
                                                                     (Request("palletid_" & objOrdinePrev.Chiave & "_" & confstamp.Chiave & "_" & numetichcorrente) & "").Trim,
                                                                     False,
                                                                     "GestioneOrdiniProduzione",
                                                                     progrrigaprec, progreEtich, parametriAggiuntivi) Then Throw New Exception("er_CostruisciParametriStampa_" & objOrdinePrev.Chiave)
                                                        If Not FunzioniStampe.InserisciDocumentoDaStampare(cn, tr,
                                                                                               "",
                                                                                               confstamp.Stampante,
                                                                                               "",
                                                                                               0,
                                                                                               FunzioniStampe.Tipologia.ETICHETTE_LOTTO_PRODUZIONE_FORNITORE,
                                                                                               qta,
                                                                                               objOrdinePrev.Chiave,
                                                                                               confstamp.Chiave,
                                                                                               1, chiaveEtich, confstamp.CodaStampa, confstamp.IncrementaEtich,
                                                                                               parametriAggiuntivi) Then Throw New Exception("er_InserisciDocumentoDaStampare_" & objOrdinePrev.Chiave)

                                                        If confstamp.IncrementaEtich Then
                                                            If Not FunzioniEtichette.SettaEtichetteStampate(cn, tr, chiaveEtich, 1) Then Throw New Exception("er_SettaEtichetteStampate_" & chiaveEtich)
                                                        End If

                                                    Next

                                                Case FunzioniStampe.SoftwareEtichetta.SCRIPT

                                                Case FunzioniStampe.SoftwareEtichetta.PDF
                                                    ' In order mode PDF rows carry no pallet handling:
                                                    ' no pallet label is stored, and the order-label
                                                    ' format receives an empty pallet ID and no deposit.
                                                    For numriga As Integer = 0 To numrighestampate - 1
                                                        progrrigaprec = progrrigaprec + 1

                                                        Dim nomeFilePDF As String = ""
                                                        Select Case confstamp.Formato
                                                            Case "ETICHETTAORDINE"
                                                                Dim objEtichetta As VELVORO_EtichettaOrdine
                                                                objEtichetta = New VELVORO_EtichettaOrdine(Login)
                                                                objEtichetta.GeneraReportPDF_VELVORO(cn_dc, dbRead,
                                                                                                  Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"),
                                                                                                  nomeFilePDF, _
                                                                                                  objOrdinePrev, Nothing, Nothing, Nothing, Nothing, objArticolo, _
                                                                                                  qta, progrrigaprec + progreEtich, testatalottoEstraibile, "", False, "GestioneOrdiniProduzione")
                                                                ' The order-label generator reports failure through
                                                                ' an empty file name.
                                                                If nomeFilePDF.Trim = "" Then
                                                                    Throw New Exception("er_GeneraReportPDF_VELVORO_" & objOrdinePrev.Chiave)
                                                                End If
                                                            Case Else
                                                                Dim parametriAggiuntivi As String = ""
                                                                If Not FunzioniStampe.CostruisciParametriStampa(dbRead,
                                                                             cn,
                                                                             tr,
                                                                             objOrdinePrev,
                                                                             objVersamento,
                                                                             Nothing, Nothing, Nothing,
                                                                             objArticolo,
                                                                             qta,
                                                                             testatalottoEstraibile,
                                                                             FunzioniEtichette.AzionePalletID.NonDefinito,
                                                                             "",
                                                                             False,
                                                                             "GestioneProdotti",
                                                                             progrrigaprec, progreEtich, parametriAggiuntivi) Then Throw New Exception("er_CostruisciParametriStampa_" & objArticolo.Codice)

                                                                Dim hashparameters As New Hashtable
                                                                hashparameters.Add("parametristampa", parametriAggiuntivi)

                                                                Dim objReport As New PWReport.PWReport(Login, ListaFunzioni, ListaParametri)
                                                                ' The file name follows the same "EtichProd_" plus
                                                                ' product and summed number pattern as in deposit
                                                                ' mode.
                                                                nomeFilePDF = objReport.GeneraPDF(PWReport.PWReport.TipoStampa.EtichettaProdotto,
                                                                      objFormato.NomeFile,
                                                                         Login.Lingua,
                                                                         Login.NazioneAzienda,
                                                                          chiaveEtich, "EtichProd_" & objArticolo.Codice & "_" & progrrigaprec + progreEtich,
                                                                          False, hashparameters)

                                                                If (nomeFilePDF Is Nothing) OrElse (nomeFilePDF.Trim = "") Then Throw New Exception("er_GeneraPDF_EtichProd_ELLADEX")

                                                        End Select

                                                        ' Each PDF is queued with quantity 1 and one copy,
                                                        ' referencing the order key.
                                                        If nomeFilePDF <> "" Then
                                                            If Not FunzioniStampe.InserisciDocumentoDaStampare(cn, tr,
                                                                                                                   nomeFilePDF,
                                                                                                                   confstamp.Stampante,
                                                                                                                   "",
                                                                                                                   0,
                                                                                                                   FunzioniStampe.Tipologia.ETICHETTE_LOTTO_PRODUZIONE_FORNITORE,
                                                                                                                   1,
                                                                                                                   objOrdinePrev.Chiave,
                                                                                                                   confstamp.Chiave,
                                                                                                                   1, chiaveEtich, confstamp.CodaStampa, confstamp.IncrementaEtich, "") Then Throw New Exception("er_InserisciDocumentoDaStampare_" & objOrdinePrev.Chiave)

                                                            If confstamp.IncrementaEtich Then
                                                                If Not FunzioniEtichette.SettaEtichetteStampate(cn, tr, chiaveEtich, 1) Then Throw New Exception("er_SettaEtichetteStampate_" & chiaveEtich)
                                                            End If
                                                        End If
                                                    Next
                                                Case Else


                                            End Select
                                        End If
                                    Next

                                End If


                            Next


                        End If

                    End If

                Next
            End If

            ' Nothing is committed until every deposit or order has been queued. Clearing tr
            ' afterwards keeps the Catch from rolling back a committed transaction if the
            ' navigation below throws.
            tr.Commit()
            tr = Nothing
            cn.Close()
            cn_dc.Close()
            dbRead.Close()
            pathFilePDF_script = ""
            divDati = Nothing
            ' From the print window, the label print page is reloaded through AJAX into
            ' container2, keeping the mode, the containers and the search filters.
            If (Request("windowprov") IsNot Nothing AndAlso Request("windowprov").Trim = "stampaetichette") Then
                pathFilePDF_script = "app=" & Request("app")
                pathFilePDF_script = pathFilePDF_script & "&page=2"
                pathFilePDF_script = pathFilePDF_script & "&azione=stampaetichette"
                pathFilePDF_script = pathFilePDF_script & "&modalitastampaetich=" & Request("modalitastampaetich")

                pathFilePDF_script = pathFilePDF_script & "&container1=" & Request("container1")
                pathFilePDF_script = pathFilePDF_script & "&container2=" & Request("container2")
                pathFilePDF_script = pathFilePDF_script & "&container3=" & Request("container3")

                pathFilePDF_script = pathFilePDF_script & "&cercalineaprod=" & Request("cercalineaprod")
                pathFilePDF_script = pathFilePDF_script & "&stampatoetich=" & Request("stampatoetich")
                divDati = New HtmlControls.HtmlGenericControl("SCRIPT")
                ' Values are JavaScript-encoded so that quotes in the query or the container name
                ' cannot break the script literal.
                divDati.InnerHtml = "AjaxExecute('" & System.Web.HttpUtility.JavaScriptStringEncode(pathFilePDF_script) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                Me.Controls.Add(divDati)
            Else
                If (Request("modalitastampaetich") IsNot Nothing AndAlso Request("modalitastampaetich").Trim = "versamenti") Then
                    ' From the weekly load screen the load view is reloaded for the same plant,
                    ' week and day.
                    If (Request("vaia") IsNot Nothing AndAlso Request("vaia").Trim <> "" AndAlso Request("vaia").Trim = "CaricoSettimanale") Then
                        pathFilePDF_script = "app=" & Request("app")
                        pathFilePDF_script = pathFilePDF_script & "&page=2"
                        pathFilePDF_script = pathFilePDF_script & "&azione=visualizzacaricoprod"
                        pathFilePDF_script = pathFilePDF_script & "&cercaimpianto=" & Request("cercaimpianto")
                        pathFilePDF_script = pathFilePDF_script & "&cercasettimana=" & Request("cercasettimana")
                        pathFilePDF_script = pathFilePDF_script & "&cercagiorno=" & Request("cercagiorno")

                        ' The query string is passed through GeneraUrl before it is embedded in
                        ' the script.
                        GeneraUrl(pathFilePDF_script, False, True, False)
                        divDati = New HtmlControls.HtmlGenericControl("SCRIPT")
                        divDati.InnerHtml = "AjaxExecute('" & pathFilePDF_script & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');"
                        Me.Controls.Add(divDati)
                    Else
                        ' Deposit mode without the weekly load returns to the order card with no
                        ' message.
                        VaiSchedaOrdine("")
                    End If


                Else
                    ' Order mode returns to the order search with no message.
                    VaiRicercaOrdine("")
                End If
            End If


        Catch ex As Exception
            ' Logged with the current user before the rollback and before the message is shown.
            Utility.LogRecord(ex, Login.Utente)
            ' tr is Nothing when opening cn or starting the transaction failed, or after the commit.
            If tr IsNot Nothing Then tr.Rollback()
            ' An error is shown to the user in a window when called from the print window,
            ' otherwise on the order card in deposit mode and on the order search in order mode.
            If (Request("modalitastampaetich") IsNot Nothing AndAlso Request("modalitastampaetich").Trim = "versamenti") Then
                If (Request("windowprov") IsNot Nothing AndAlso Request("windowprov").Trim = "stampaetichette") Then
                    ' The exception text, which is an error code plus a key, is shown in a window.
                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, ex.Message, Request))
                Else
                    If (Request("modalitastampaetich") IsNot Nothing AndAlso Request("modalitastampaetich").Trim = "versamenti") Then
                        VaiSchedaOrdine(ex.Message)
                    End If
                End If
            Else
                If (Request("windowprov") IsNot Nothing AndAlso Request("windowprov").Trim = "stampaetichette") Then
                    Me.Controls.Add(New PWWindow(Login, Language, ListaFunzioni, ex.Message, Request))
                Else
                    ' In order mode the message is passed back to the order search.
                    VaiRicercaOrdine(ex.Message)
                End If
            End If
        Finally
            ' Closes whatever is still open after a failure. On success all three connections are
            ' already closed, so these checks do nothing.
            If cn.State <> ConnectionState.Closed Then cn.Close()
            If cn_dc.State <> ConnectionState.Closed Then cn_dc.Close()
            If dbRead.State <> ConnectionState.Closed Then dbRead.Close()

        End Try

    End Sub

#End Region

End Class
