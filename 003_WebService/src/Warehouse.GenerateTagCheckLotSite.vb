' Web service operations for warehouse labels and checks, all working on company data through ODBC
' connections built from Login. GenerateTag resolves the product (through its asset record when it
' is one) and finds or creates the lot when quality parameters require one. It then finds or
' creates a label header and queues print documents, whose form depends on the sheet format's
' Software value. CheckLotProduct and CheckSiteCode validate a lot against a product and a site
' against a movement-list configuration, and GetLastShipPrepInSite lists origin lists with open
' rows toward a site. Each method catches its own exceptions, logs them through Utility.LogRecord
' and reports failure as False or as a failed Result.
Imports System.Data.Odbc
Imports System.ServiceModel.Description
Imports System.Web
Imports System.Collections.Specialized
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions

Imports TelnoVanWS

Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Diagnostics.Eventing.Reader
Imports System.Security.Cryptography.X509Certificates
Imports PWPasswordManager
Imports Newtonsoft.Json.Linq
Imports System.ServiceModel.Syndication
Imports GestioneOrdiniProduzione
Imports System.ServiceModel
Imports ObnoNo
Imports PWReport

Partial Public Class Warehouse
    Implements TelnoVanWS.Warehouse.IWarehouse

    ''' <summary>
    ''' lunghezza numero lotto
    ''' </summary>
    ''' <remarks>
    ''' serve per effettuare controlli sul numero lotto
    ''' </remarks>


#Region "ETICHETTE"

    ''' <summary>
    ''' genera etichette
    ''' </summary>
    ''' <param name="ProductCode">codice prodotto</param>
    ''' <param name="LotNumber">numero lotto</param>
    ''' <param name="TagFormat">formato etichette</param>
    ''' <param name="Quantity">quantità</param>
    ''' <param name="TagNumber">numero etichette</param>
    ''' <returns>esito generazione etichette</returns>
    Public Function GenerateTag(ProductCode As String, LotNumber As String, TagFormat As Integer, Quantity As Decimal, TagNumber As Integer, EntityCode As String) As Boolean Implements TelnoVanWS.Warehouse.IWarehouse.GenerateTag
        ' Three connections are used. DBMa, on Login.DBString, only feeds the print-parameter
        ' builder and the order-label report. DBAz carries transaction Tr for every write.
        ' DBAzNoTran reads outside Tr, so its lookups cannot see rows Tr has not committed yet.
        Dim DBMa As New OdbcConnection
        Dim DBAz As New OdbcConnection
        Dim Tr As OdbcTransaction = Nothing
        Dim DBAzNoTran As New OdbcConnection ' questo va usato per le query che NON sono da includere nella transazione
        Try
            DBMa.ConnectionString = Login.DBString
            DBMa.Open()
            DBAz.ConnectionString = Login.DBAziendaString
            DBAz.Open()
            Tr = DBAz.BeginTransaction
            DBAzNoTran.ConnectionString = Login.DBAziendaString
            DBAzNoTran.Open()
            Dim F_Al_F As New PWKernel.FunzioniEtichette(Login)
            Dim F_Lo_Qua As New PWKernel.FunzioniControlloQualita(Login)
            Dim F_Elem As New PWKernel.FunzioniElementi(Login)

            Dim OPO As New OperazioniOrdine(Utility, Login, New Dictionary(Of String, String), New Dictionary(Of String, String))
            ' Both dictionaries come from the same call and are handed to PWReport when labels are
            ' rendered as PDF.
            Dim paramEtichette As Dictionary(Of String, String) = Utility.GetFunctions("GestioneEtichette", "", True, False)
            Dim dictionaryFunctions As Dictionary(Of String, String) = Utility.GetFunctions("GestioneEtichette", "", True, False)

            Dim SKUNoCespite As String = ""
            Dim _Tipo As PWKernel.FunzioniStampe.Tipologia = 0
            Dim UsaDitta As Boolean = True
            ' USADITTA in the GestioneCespiti parameters is passed to the asset lookup. A missing
            ' or empty value keeps True. A value Boolean.Parse rejects (anything but True or
            ' False, in any case) throws, and the whole call then returns False.
            Dim paramCES As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
            If paramCES.ContainsKey("USADITTA") Then
                If paramCES("USADITTA") <> "" Then UsaDitta = Boolean.Parse(paramCES("USADITTA"))
            End If
            ' For the CORO company group only, the code is left-padded with zeros to 23 characters
            ' before any lookup, so "ABC" becomes 20 zeros followed by "ABC".
            If Login.GruppoAzienda = "CORO" Then ' per ora si fa solo per il coro
                ProductCode = ProductCode.PadLeft(23, "0"c)
            End If
            Dim Prod As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBAzNoTran, If(ProductCode, "").Trim, False, False)
            ' VB string comparison treats Nothing as equal to "", so a product returned with no
            ' code also raises here. The message carries the trimmed requested code.
            If Prod.Codice?.Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & If(ProductCode, "").Trim)
            End If
            Dim ParControllo As PWKernel.FunzioniProdotti.ParametriControlloQualita
            Dim AnagraficaElemento As New PWKernel.FunzioniElementi.AnagraficaElementi
            Dim Lotto As New PWKernel.FunzioniControlloQualita.TestataLotto


            ' SKUNoCespite is the code every later lookup and insert uses. For an asset product
            ' whose asset record names a product code, it is that code; otherwise it is the
            ' product's own code.
            If Prod.Cespite = True Then
                Dim Cespite As PWKernel.FunzioniCespiti.Cespite = FunzioniCespiti.PrelevaCespite(DBAz, Prod.Codice,
                                                                                             UsaDitta, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                If Cespite.CodiceProdotto?.Trim <> "" Then
                    SKUNoCespite = Cespite.CodiceProdotto
                    _Tipo = PWKernel.FunzioniStampe.Tipologia.Cespite
                Else
                    SKUNoCespite = Prod.Codice
                    _Tipo = 0
                End If

            Else
                SKUNoCespite = Prod.Codice
                _Tipo = 0
            End If
            'esco e rieseguo un prodotto x verificare se è gestito il lotto 
            'fine verifica se è cespite
            'ottengo il prodotto senza cespite ( uguale al prodotto in caso di no cespite)
            ParControllo = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBAzNoTran, SKUNoCespite) 'prodotto senza cespite
            ' The entity code is optional, but when given it must exist. Its code later tags a
            ' newly created lot and feeds the print parameters. When blank, AnagraficaElemento
            ' stays a new, unfilled record.
            If EntityCode?.Trim <> "" Then
                AnagraficaElemento = F_Elem.PrelevaAnagraficaElementi(DBAzNoTran, EntityCode, PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Tutti, False, False, False, False, False) 'SE DITTA VUOTO => NO FILTRO SU DITTA
                If AnagraficaElemento.Codice?.Trim = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & EntityCode)
                End If
            End If


            ' Lot handling runs only when quality parameters exist for SKUNoCespite and ask for
            ' traceability or an incoming check. Otherwise Lotto stays a new, unfilled record for
            ' the rest of the call.
            If ParControllo.Chiave > 0 AndAlso (ParControllo.Tracciabilita OrElse ParControllo.controllaIngresso) Then
                ' A lot number made only of zeros, LunghezzaNumeroLotto long, means no lot was
                ' given. With a length of 6, only "000000" (after trimming) matches. In that case
                ' the product's default-empty lot is reused or created.
                If LotNumber.Trim = "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                    Lotto = F_Lo_Qua.RecuperaTestataLottoDaLottoEsterno(DBAzNoTran, SKUNoCespite?.Trim,
                                                                        PWKernel.FunzioniControlloQualita.TipoLotto.DefaultVuoto, "", "")


                    If Lotto.Chiave <= 0 Then
                        ' The creation date is today's date turned into an integer of the form
                        ' yyyyMMdd.
                        Dim ChiaveLotto As Integer = F_Lo_Qua.InserisciTestataLotto(DBAz, Tr,
                                                                                    PWKernel.FunzioniControlloQualita.TipoLotto.DefaultVuoto,
                                                                              "", "", SKUNoCespite?.Trim, "", CInt(DateTime.Now.ToString("yyyyMMdd")), 0, 0,
                                                                              PWKernel.FunzioniControlloQualita.TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")


                        If ChiaveLotto <= 0 Then
                            Throw New Exception("er_InserisciTestataLotto")
                        End If
                        ' The new lot is read back through DBAz and Tr because the row is not
                        ' committed yet, so DBAzNoTran would not see it.
                        Lotto = F_Lo_Qua.RecuperaTestataLotto(DBAz, Tr, ChiaveLotto)
                        If Lotto.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataLotto_" & ChiaveLotto)
                        End If
                    End If
                Else
                    ' For a given number, the lookup order is: this product's internal lot number;
                    ' then an external lot number registered with the entity code; then, for the
                    ' CORO group only, the same external number with no entity; and only then a
                    ' new lot. Outside that group no lot is created here.
                    Lotto = F_Lo_Qua.RecuperaTestataLottoDaLottoInterno(DBAzNoTran, LotNumber, SKUNoCespite?.Trim)
                    If Lotto.Chiave <= 0 Then
                        Lotto = F_Lo_Qua.RecuperaTestataLottoDaLottoEsterno(DBAzNoTran, SKUNoCespite?.Trim,
                                                                            PWKernel.FunzioniControlloQualita.TipoLotto.DefaultStringa,
                                                                            LotNumber, AnagraficaElemento.Codice)
                        If Lotto.Chiave <= 0 Then
                            If Login.GruppoAzienda = "CORO" Then
                                Lotto = F_Lo_Qua.RecuperaTestataLottoDaLottoEsterno(DBAzNoTran, SKUNoCespite?.Trim,
                                                                            PWKernel.FunzioniControlloQualita.TipoLotto.DefaultStringa,
                                                                            LotNumber, "")
                                If Lotto.Chiave <= 0 Then
                                    ' The new lot keeps LotNumber as its external number, together
                                    ' with the trimmed entity code.
                                    Dim ChiaveLotto As Integer =
                                       F_Lo_Qua.InserisciTestataLotto(DBAz, Tr,
                                                                      PWKernel.FunzioniControlloQualita.TipoLotto.
                                                                          DefaultStringa, LotNumber, AnagraficaElemento.Codice?.Trim, SKUNoCespite?.Trim,
                                                               "01", DateTime.Now.ToInt, 0, 0,
                                                               PWKernel.FunzioniControlloQualita.
                                                                   TipoRiferimentoOrigineLotto.Nessuno, 0, 0, "")


                                    If ChiaveLotto <= 0 Then
                                        Throw New Exception("er_InserisciTestataLotto_" & Prod.Codice)
                                    End If
                                    Lotto = F_Lo_Qua.RecuperaTestataLotto(DBAz, Tr, ChiaveLotto)
                                    'imposto il codice elemento usato nella creazione del lotto 
                                    If AnagraficaElemento.Codice.IsNotEmpty Then
                                        ' The entity code is also written into CODICEELEMENTO of
                                        ' dt_lotti_head for this lot key. A result of zero or less
                                        ' counts as no row updated and aborts the call.
                                        If Utility.SetFlag(DBAz, Tr, "dt_lotti_head", AnagraficaElemento.Codice, "CODICEELEMENTO",
                                                      New StringCollection From {"CHIAVE=" & Lotto.Chiave}) <= 0 Then
                                            Throw New Exception("er_UPDATE_TestataLotto_CODICEELEMENTO_" & Lotto.Chiave)
                                        End If
                                    End If
                                End If
                                If Lotto.Chiave <= 0 Then
                                    Throw New Exception("er_RecuperaTestataLottoDaLottoInterno_" & LotNumber)
                                End If
                            End If

                        End If
                    End If
                End If
                ' Whatever lot was resolved must belong to SKUNoCespite, compared trimmed and
                ' case-insensitively. For an asset this is the asset's product code, although the
                ' message quotes ProductCode.
                If Lotto.CodiceProdotto.ToUpper.Trim <> SKUNoCespite.ToUpper.Trim Then
                    Throw New Exception("er_lotto_" & Lotto.CodiceProdotto.Trim & "nonAssociatoAProdotto_" & ProductCode.Trim)
                End If
            End If
            'RECUPERO LA CONFIGURAZIONE
            Dim ConfEtich As PWKernel.FunzioniStampe.ConfigurazioneStampa = FunzioniStampe.RecuperaConfigurazioneDaChiaveToPrint(DBAzNoTran, TagFormat, Login.Utente)
            ' The print configuration comes from TagFormat and the current user. Its Formato names
            ' the sheet format, which must exist, and that format's Software value later chooses
            ' how print documents are queued.
            Dim FormatoFoglio As PWKernel.FunzioniStampe.FormatoFoglio = FunzioniStampe.RecuperaFormatoFoglio(DBAzNoTran, If(ConfEtich.Formato, "").Trim)
            If FormatoFoglio.Codice?.Trim = "" Then
                Throw New Exception("er_RecuperaFormatoFoglio_KConfEtich" & ConfEtich.Chiave)
            End If
            'recupero/inserisco etichette
            Dim K_TestataEtichetta As Integer = 0
            Dim numEtich As Integer = 0
            Dim Progressivo As Integer = 0
            ' A Nothing list signals a SQL failure. An empty list means no label header exists yet
            ' for this lot and product.
            Dim D_Lista As ArrayList = F_Al_F.RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif(DBAzNoTran,
                                                                                                  Lotto.Chiave,
                                                                                                  SKUNoCespite?.Trim)
            If D_Lista Is Nothing Then 'ERRORE OPERAZIONI SQL
                Throw New Exception("er_RecuperaEtichette_DaChiaveTestataLottoProdottoNoRif" & "_" & Lotto.Chiave & "_" &
                                    SKUNoCespite?.Trim)
            End If


            ' Only the first header is used. Its key receives every print document, and its
            ' Progressivo offsets the label numbers: with Progressivo 10 and TagNumber 3, the
            ' labels are numbered 11, 12 and 13.
            For Each riga As PWKernel.FunzioniEtichette.Etichetta In D_Lista
                K_TestataEtichetta = riga.Chiave
                Progressivo = riga.Progressivo
                Exit For
            Next
            If K_TestataEtichetta <= 0 Then
                ' When no header exists, a new one is inserted with Quantity. Progressivo then
                ' stays 0, so numbering starts at 1.
                K_TestataEtichetta = F_Al_F.InserisciEtichetta(DBAz, Tr, PWKernel.FunzioniEtichette.TipoEtichetta.LottoPerProdottoPerEtichetteDa1, SKUNoCespite.Trim, Lotto.Chiave, "", Quantity, PWKernel.FunzioniEtichette.TipoRiferimento.Nessuno, 0, 0, "", "", "")
                If K_TestataEtichetta <= 0 Then
                    Throw New Exception("er_inserisciEtichetta" & "_" & SKUNoCespite.Trim & "_" & LotNumber)
                End If
            End If

            ' This commit makes the lot and label header permanent before any print work. A later
            ' failure rolls back only the new transaction opened next, so the lot and header
            ' remain saved.
            Tr.Commit()
            Tr = DBAz.BeginTransaction()
            'Inserisco la documento da stampare per ogni etichetta
            Dim CodicePallet As String = ""
            Dim ContatorePalletID As String = ""
            Dim CodiceLabelPallet As PWKernel.FunzioniEtichette.LabelPallet = Nothing
            Dim AzionePalletID As PWKernel.FunzioniEtichette.AzionePalletID = PWKernel.FunzioniEtichette.AzionePalletID.Nessuna

            ' Software selects how documents are queued. Value 1 builds print parameters and
            ' queues one document per label. Value 2 queues a single document for all labels,
            ' without parameters. Value 0 renders a PDF per label and queues each one. Value 3,
            ' and any other value, queues nothing, yet the call still commits and returns True.
            Select Case FormatoFoglio.Software
                Case 3 'nastri manuali
                Case 1
                    ' A zero or negative TagNumber skips the loop. numEtich counts the labels from
                    ' 1 and goes to the parameter builder together with Progressivo.
                    For indexEtichette As Integer = 0 To TagNumber - 1
                        'considero ogni riga
                        numEtich += 1
                        'gestione pallet
                        'gestione pallet
                        CodicePallet = ""
                        CodiceLabelPallet = Nothing
                        AzionePalletID = PWKernel.FunzioniEtichette.AzionePalletID.Nessuna

                        'RECUPERO IL PROGRESSIVO ETICHETTE X IL RIFERIMENTO (se esiste riprendo questo)
                        If ConfEtich.UtilizzaPalletID = True Then
                            AzionePalletID = PWKernel.FunzioniEtichette.AzionePalletID.Carica
                        End If
                        'fine gestione pallet

                        Dim ParametriStampa As String = ""
                        If FunzioniStampe.CostruisciParametriStampa(DBMa, DBAz, Tr, 0, 0, "", 0, 0, SKUNoCespite?.Trim, Quantity, Lotto.Chiave, AzionePalletID, "", False, "GestioneOrdiniProduzione", numEtich, Progressivo, ParametriStampa, 0, "", "", AnagraficaElemento) = False Then
                            Throw New Exception("er_CostruisciParametriStampa_" & SKUNoCespite?.Trim)
                        End If
                        ' Each label is queued as its own document with Quantity and a count of 1,
                        ' linked to the label header and to the configuration's printer and queue.
                        If FunzioniStampe.InserisciDocumentoDaStampare(DBAz, Tr, "", ConfEtich.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.Etichetta, Quantity, 0, ConfEtich.Chiave, 1, K_TestataEtichetta, ConfEtich.CodaStampa, ConfEtich.IncrementaEtich, ParametriStampa) = False Then
                            Throw New Exception("er_InserisciDocumentoDaStampare_" & SKUNoCespite?.Trim)
                        End If
                        ' With IncrementaEtich set, the header's printed count rises by one for
                        ' each queued label.
                        If ConfEtich.IncrementaEtich = True Then
                            If F_Al_F.SettaEtichetteStampate(DBAz, Tr, K_TestataEtichetta, 1) = False Then
                                Throw New Exception("er_SettaEtichetteStampate_" & K_TestataEtichetta)
                            End If
                        End If
                    Next
                Case 2
                    ' A single document covers all labels, with TagNumber passed as the count. The
                    ' printed count is not updated in this branch.
                    If FunzioniStampe.InserisciDocumentoDaStampare(DBAz, Tr, "", ConfEtich.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.Etichetta, Quantity, 0, ConfEtich.Chiave, TagNumber, K_TestataEtichetta, ConfEtich.CodaStampa, ConfEtich.IncrementaEtich, "") = False Then
                        Throw New Exception("er_InserisciDocumentoDaStampare")
                    End If
                Case 0
                    For indexEtichette As Integer = 0 To TagNumber - 1
                        'considero ogni riga
                        numEtich += 1
                        'gestione pallet
                        ContatorePalletID = ""
                        CodicePallet = ""
                        CodiceLabelPallet = Nothing
                        AzionePalletID = PWKernel.FunzioniEtichette.AzionePalletID.Nessuna

                        'RECUPERO IL PROGRESSIVO ETICHETTE X IL RIFERIMENTO (se esiste riprendo questo)
                        If ConfEtich.UtilizzaPalletID = True Then
                            Dim AnagraficaElementoPallet As New PWKernel.FunzioniElementi.AnagraficaElementi
                            Dim AnagraficaIndirizzo As New PWKernel.FunzioniElementi.AnagraficaIndirizzo
                            If Lotto.CodiceElemento?.Trim <> "" Then
                                AnagraficaElementoPallet = F_Elem.PrelevaAnagraficaElementi(DBAzNoTran, If(Lotto.CodiceElemento, ""), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Tutti, False, False, False, False, False)
                                If AnagraficaElementoPallet.Indirizzi.Count > 0 Then
                                    AnagraficaIndirizzo = CType(AnagraficaElementoPallet.Indirizzi(0), PWKernel.FunzioniElementi.AnagraficaIndirizzo)
                                End If
                            End If
                            ContatorePalletID = F_Al_F.CalcolaContatorePalletID(If(Lotto.MagazzinoOrigine, ""))
                            If (ContatorePalletID Is Nothing) OrElse (ContatorePalletID.Trim = "") Then
                                Throw New Exception("er_CalcolaContatorePalletID_" & Lotto.MagazzinoOrigine)
                            End If
                            CodicePallet = If(Lotto.MagazzinoOrigine, "")
                            AzionePalletID = PWKernel.FunzioniEtichette.AzionePalletID.Carica
                            If (F_Al_F.InserisciLabelPallet(DBAz, Tr, SKUNoCespite.Trim, Lotto.Chiave, 0, numEtich + Progressivo, Quantity, ContatorePalletID, CodicePallet,
                                                        If(AnagraficaElementoPallet.Codice, ""), If(AnagraficaElementoPallet.RagioneSociale, ""), If(AnagraficaIndirizzo.Via, ""), If(AnagraficaIndirizzo.Localita, ""),
                                                        If(AnagraficaIndirizzo.CAP, ""), AnagraficaIndirizzo.Nazione, AzionePalletID, "GestioneProdotti", Login.Utente)) <= 0 Then
                                Throw New Exception("er_InserisciLabelPallet_" & ContatorePalletID)
                            End If
                        End If
                        'fine gestione pallet
                        Dim PathReportGenerato As String = ""

                        ' Format ETICHETTAORDINE renders through VELVORO_EtichettaOrdine, using
                        ' dictionaries under Login.RootPath, after setting Login.SessionID. Every
                        ' other format builds print parameters and renders FormatoFoglio.NomeFile
                        ' through PWReport. In both cases an empty path aborts the call.
                        Select Case ConfEtich.Formato
                            Case "ETICHETTAORDINE"
                                Login.SessionID = "WFC_Etichette"
                                Dim VELVORO As New VELVORO_EtichettaOrdine(Login)
                                VELVORO.GeneraReportPDF_VELVORO(DBAzNoTran, DBMa, Login.RootPath & "\PWNET\Applications\GestioneOrdiniProduzione\Dictionary", PathReportGenerato, 0, 0, "", 0, 0, SKUNoCespite.Trim, Quantity, numEtich + Progressivo, Lotto.Chiave, ContatorePalletID, False, "GestioneOrdiniProduzione")
                                If PathReportGenerato.Trim = "" Then
                                    Throw New Exception("er_GeneraReportPDF_VELVORO_" & SKUNoCespite.Trim)
                                End If
                            Case Else
                                Dim ParametriStampa As String = ""
                                'gestione pallet
                                'RECUPERO IL PROGRESSIVO ETICHETTE X IL RIFERIMENTO (se esiste riprendo questo)
                                If FunzioniStampe.CostruisciParametriStampa(DBMa, DBAz, Tr, Nothing, Nothing, Nothing, Nothing, Nothing, Prod, Quantity, Lotto.Chiave, AzionePalletID, "", False, "GestioneProdotti", numEtich, Progressivo, ParametriStampa, 0, "", "", AnagraficaElemento) = False Then 'da vedere x la stampa del successirvo (progressivo) nei parametri
                                    Throw New Exception("er_CostruisciParametriStampa_" & SKUNoCespite)
                                End If
                                'fine gestione pallet
                                ''generazione report da usare x la stampa
                                ''gestione del prodotto ed utilizzo delle tabbele di lookup
                                Dim parameters As New Hashtable
                                parameters.Add("parametristampa", ParametriStampa)
                                Dim reporter As New PWReport.PWReport(Login, paramEtichette, dictionaryFunctions)
                                ' The file name joins SKUNoCespite, the label number and a
                                ' timestamp down to the second, for example EtichProd_ABC_11
                                ' followed by yyyyMMddHHmmss. The parameter string reaches the
                                ' report under the key parametristampa.
                                PathReportGenerato = reporter.GeneraPDF(PWReport.PWReport.TipoStampa.Etichetta, FormatoFoglio.NomeFile, Login.Lingua, Login.NazioneAzienda, K_TestataEtichetta, "EtichProd_" & SKUNoCespite & "_" & numEtich + Progressivo & Date.Now.ToString("yyyyMMddHHmmss"), False, parameters, "", "")
                                If PathReportGenerato?.Trim = "" Then
                                    Throw New Exception("er_GeneraPDF_EtichProd")
                                End If

                        End Select
                        If PathReportGenerato <> "" Then
                            'documento da stampare per l'etichetta n. corrente
                            If FunzioniStampe.InserisciDocumentoDaStampare(DBAz, Tr, PathReportGenerato, ConfEtich.Stampante, "", 0, PWKernel.FunzioniStampe.Tipologia.Etichetta, 1, 0, ConfEtich.Chiave, 1, K_TestataEtichetta, ConfEtich.CodaStampa, ConfEtich.IncrementaEtich, "") = False Then
                                Throw New Exception("er_InserisciDocumentoDaStampare_" & SKUNoCespite.Trim)
                            End If

                            If ConfEtich.IncrementaEtich = True Then
                                If F_Al_F.SettaEtichetteStampate(DBAz, Tr, K_TestataEtichetta, 1) = False Then
                                    Throw New Exception("er_SettaEtichetteStampate_" & K_TestataEtichetta)
                                End If
                            End If
                        End If


                    Next
            End Select


            ' This second commit covers every queued document, pallet row and printed-count
            ' update. DBMa is closed only by the Finally block.
            Tr.Commit()

            DBAz.Close()
            DBAzNoTran.Close()

            Return True
        Catch ex As Exception
            ' Tr is Nothing only if opening a connection or starting the first transaction failed;
            ' otherwise the transaction currently open is rolled back. The caller sees just False,
            ' and the details exist only in the log.
            If Tr IsNot Nothing Then
                Tr.Rollback()
            End If
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            ' Each connection is closed only if it is still open, which covers both the early
            ' close on success and failures before Open.
            If DBAz.State <> ConnectionState.Closed Then
                DBAz.Close()
            End If
            If DBAzNoTran.State <> ConnectionState.Closed Then
                DBAzNoTran.Close()
            End If
            If DBMa.State <> ConnectionState.Closed Then
                DBMa.Close()
            End If
        End Try
    End Function

#Region "Validazioni"

    ''' <summary>
    ''' verifica che il lotto inserito sia associato al prodotto inserito
    ''' </summary>
    ''' <param name="ProductCode">codice prodotto</param>
    ''' <param name="LotNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckLotProduct(ProductCode As String, LotNumber As String) As Boolean Implements TelnoVanWS.Warehouse.IWarehouse.CheckLotProduct
        Dim DBAz As New OdbcConnection
        Try
            DBAz.ConnectionString = Login.DBAziendaString
            DBAz.Open()

            ' Unlike GenerateTag, the product code is only trimmed here, never padded, and asset
            ' products are not mapped to another code.
            Dim Prod As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBAz, ProductCode.Trim, False, False)
            If Prod.Codice?.Trim = "" Then
                Throw New Exception("er_PrelevaProdotto_" & ProductCode.Trim)
            End If

            ' A product without quality parameters, or without traceability, passes with True. The
            ' incoming-check flag plays no part in this check.
            Dim ParControllo As PWKernel.FunzioniProdotti.ParametriControlloQualita = FunzioniProdotti.RecuperaParametriControlloQualitaDaCodiceProdotto(DBAz, ProductCode)
            Dim Lotto As New PWKernel.FunzioniControlloQualita.TestataLotto
            If ParControllo.Chiave > 0 AndAlso ParControllo.Tracciabilita = True Then
                ' The all-zero lot number means no lot and is accepted without any lookup.
                If LotNumber.Trim = "".PadLeft(LunghezzaNumeroLotto, "0"c) Then
                    Return True
                End If
                Dim F_Lo_Qua As New PWKernel.FunzioniControlloQualita(Login)
                ' Only internal lot numbers are searched. A lot known only by an external number
                ' is not found, which raises and makes the call return False.
                Lotto = F_Lo_Qua.RecuperaTestataLottoDaLottoInterno(DBAz, LotNumber, Prod.Codice)
                If Lotto.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaTestataLottoDaLottoInterno_" & LotNumber)
                End If
                ' Lot and product codes are compared trimmed and case-insensitively, so "abc "
                ' matches "ABC".
                If Lotto.CodiceProdotto.Trim.ToUpper = ProductCode.Trim.ToUpper Then
                    Return True
                Else
                    Return False
                End If
            Else
                DBAz.Close()
                Return True
            End If


        Catch ex As Exception
            ' Any failure, including an unknown product or lot, yields False, the same answer as a
            ' mismatch.
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            If DBAz.State <> ConnectionState.Closed Then
                DBAz.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' verifica ubicazione
    ''' </summary>
    ''' <param name="ConfigurationCode">codice configurazione</param>
    ''' <param name="SiteCode">codice ubicazione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckSiteCode(ConfigurationCode As String, SiteCode As String) As Boolean Implements TelnoVanWS.Warehouse.IWarehouse.CheckSiteCode
        Dim DBAz As New OdbcConnection
        Try
            DBAz.ConnectionString = Login.DBAziendaString
            DBAz.Open()

            ' Both the site and the list configuration must exist. An unknown one is logged and
            ' returns False, just like a rejected site.
            Dim Ubicazione As PWKernel.FunzioniMagazzino.Ubicazione = FunzioniMagazzino.RecuperaUbicazione(DBAz, SiteCode)
            If Ubicazione.Codice?.Trim = "" Then
                Throw New Exception("er_RecuperaUbicazione_" & SiteCode)
            End If

            Dim ParametriLista As PWKernel.FunzioniMagazzino.ListaMagazzinoDefault = FunzioniMagazzino.RecuperaConfigurazioneListaDefault(DBAz, ConfigurationCode)
            If ParametriLista.Codice?.Trim = "" Then
                Throw New Exception("er_RecuperaConfigurazioneListaDefault_" & ConfigurationCode)
            End If

            ' These four list types check the site as an origin, against ListaUbiOrigine and
            ' UtilizzoUbiOri. Every other type checks it as a destination, against
            ' ListaUbiDestinazione and UtilizzoUbiDest.
            Select Case ParametriLista.TipoLista
                Case PWKernel.FunzioniMagazzino.TipoListaMovimentazione.ProduzioneAcquisto, PWKernel.FunzioniMagazzino.TipoListaMovimentazione.ProduzioneCC,
                     PWKernel.FunzioniMagazzino.TipoListaMovimentazione.ProduzioneContoVisione, PWKernel.FunzioniMagazzino.TipoListaMovimentazione.LottoControlloQualita
                    ' An empty or Nothing list places no limit, so any existing site passes.
                    If ParametriLista.ListaUbiOrigine?.Trim <> "" Then
                        ' With Inclusione a site missing from the list is rejected. With Esclusione a
                        ' site found in the list is rejected, as the picking list's stock offers them.
                        If ParametriLista.UtilizzoUbiOri = PWKernel.FunzioniMagazzino.UtilizzoListaUbicazione.Inclusione Then
                            ' The list holds codes separated by commas; a site matches a whole
                            ' code only, so site "A1" is not found in a list holding "A10".
                            If Not ParametriLista.ListaUbiOrigine.Split(","c).Select(Function(u) u.Trim).Contains(Ubicazione.Codice) Then
                                Return False
                            End If
                        Else
                            ' A usage value that is neither Inclusione nor Esclusione applies no
                            ' rule, and the site passes.
                            If ParametriLista.UtilizzoUbiOri = PWKernel.FunzioniMagazzino.UtilizzoListaUbicazione.Esclusione Then
                                If ParametriLista.ListaUbiOrigine.Split(","c).Select(Function(u) u.Trim).Contains(Ubicazione.Codice) Then
                                    Return False
                                End If
                            End If
                        End If

                    End If
                Case Else
                    If ParametriLista.ListaUbiDestinazione?.Trim <> "" Then
                        If ParametriLista.UtilizzoUbiDest = PWKernel.FunzioniMagazzino.UtilizzoListaUbicazione.Inclusione Then
                            ' Codes are trimmed after splitting, so "A1, B2" yields "A1" and "B2".
                            ' Ubicazione.Codice, however, is compared as stored and
                            ' case-sensitively.
                            If Not ParametriLista.ListaUbiDestinazione.Split(","c).Select(Function(u) u.Trim).Contains(Ubicazione.Codice) Then
                                Return False
                            End If
                        Else
                            If ParametriLista.UtilizzoUbiDest = PWKernel.FunzioniMagazzino.UtilizzoListaUbicazione.Esclusione Then
                                If ParametriLista.ListaUbiDestinazione.Split(","c).Select(Function(u) u.Trim).Contains(Ubicazione.Codice) Then
                                    Return False
                                End If
                            End If
                        End If

                    End If
            End Select


            ' Reaching this point means no rule rejected the site.
            DBAz.Close()
            Return True
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Return False
        Finally
            If DBAz.State <> ConnectionState.Closed Then
                DBAz.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' ritorna le liste oldImpegni
    ''' </summary>
    ''' <param name="SiteCode">codice ubicazione</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLastShipPrepInSite(SiteCode As String) As TelnoVanWS.Warehouse.Result Implements TelnoVanWS.Warehouse.IWarehouse.GetLastShipPrepInSite
        Dim DBAz As New OdbcConnection
        ' Result starts out failed with an empty string. On success StrResult becomes a
        ' comma-separated list of list keys; on failure it holds an error code or the exception
        ' message.
        Dim Result As New TelnoVanWS.Warehouse.Result
        Try
            Result.Success = False
            Result.StrResult = ""
            DBAz.ConnectionString = Login.DBAziendaString
            DBAz.Open()

            Dim Ubicazione As PWKernel.FunzioniMagazzino.Ubicazione = FunzioniMagazzino.RecuperaUbicazione(DBAz, SiteCode)
            If Ubicazione.Codice?.Trim = "" Then
                ' This code survives the Catch, which replaces StrResult with ex.Message only
                ' while StrResult is still empty.
                Result.StrResult = "er_invalidsite"
                Throw New Exception("er_RecuperaUbicazione_" & SiteCode)
            End If

            'RECUPERO LA LISTA DELLE CONFIGURAZIONI DI TIPOLISTA PER CAPIRE QUALI LISTE DEVO CERCARE
            Dim sqlListeAbilitate As String = "SELECT CHIAVE FROM dt_maga_list WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO='')"
            sqlListeAbilitate &= " AND TIPO =" & PWKernel.FunzioniMagazzino.TipoListaMovimentazione.ProduzioneProduzione
            sqlListeAbilitate &= " AND STATOLISTA<>" & PWKernel.FunzioniMagazzino.StatoExportLista.Bloccato
            sqlListeAbilitate &= " AND STATOLISTA<>" & PWKernel.FunzioniMagazzino.StatoExportLista.PreparazioneSemilavorato
            Dim comando As New OdbcCommand(sqlListeAbilitate, DBAz)
            comando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            Dim reader As OdbcDataReader
            reader = comando.ExecuteReader
            Dim listeAbilitate As String = ""
            ' The keys are joined with commas and the trailing comma is removed, so keys 5 and 9
            ' give "5,9".
            While reader.Read
                listeAbilitate &= reader("CHIAVE") & ","
            End While
            If listeAbilitate.EndsWith(",") Then
                listeAbilitate = listeAbilitate.TrimEnd(CChar(","))
            End If
            reader.Close()

            sqlListeAbilitate = "SELECT DISTINCT(LISTAORIGINE) FROM vl_maga_list_rowprel WHERE (DITTA IS NULL OR DITTA='' OR DITTA=?) AND (STATO IS NULL OR STATO <> 'A') AND UBICAZIONEDESTINAZIONE = ?"
            ' The keys are quoted into an IN list, so "5,9" becomes IN ('5','9'). With no enabled
            ' configuration it becomes IN ('').
            sqlListeAbilitate &= " AND LISTAORIGINE IN ('" & listeAbilitate.Replace(",", "','") & "')"
            ' A row qualifies only when its destination is this site, its STATO is not 'A', and
            ' its product has positive stock in the same site according to dt_maga_ubi_gia.
            sqlListeAbilitate &= " and CODICEPRODOTTO in (select PRODOTTO from dt_maga_ubi_gia where UBICAZIONE  = ? and QUANTITA > 0)"

            comando = New OdbcCommand(sqlListeAbilitate, DBAz)
            ' ODBC binds ? placeholders by position, not by name, so these three values must stay
            ' in the order company, destination site, stock site.
            comando.Parameters.AddWithValue("DITTA", If(Login.Azienda, ""))
            comando.Parameters.AddWithValue("UBICAZIONEDESTINAZIONE", If(SiteCode, ""))
            comando.Parameters.AddWithValue("UBICAZIONE", If(SiteCode, ""))
            Dim da As New OdbcDataAdapter(comando)
            Dim dt As New DataTable
            da.Fill(dt)
            For Each rowRiferimento In dt.Rows
                ' Each distinct origin list must load. If one does not, the method raises and
                ' returns Success False; StrResult then keeps the keys already gathered, or holds
                ' the exception message if none were gathered.
                Dim ListaMovimentazione = FunzioniMagazzino.RecuperaListaMovimentazione(DBAz, CInt(rowRiferimento("LISTAORIGINE")))
                If ListaMovimentazione.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaListaMovimentazione_" & rowRiferimento("LISTAORIGINE"))
                Else
                    Result.Success = True
                    Result.StrResult &= ListaMovimentazione.Chiave & ","
                End If

            Next

            DBAz.Close()
            ' When no list qualifies, the result is Success False with er_noresult. Otherwise the
            ' trailing comma is dropped, so "5,9," becomes "5,9".
            If Result.StrResult = "" Then
                Result.Success = False
                Result.StrResult = "er_noresult"
            Else
                If (Result.StrResult.EndsWith(",")) Then
                    Result.StrResult = Result.StrResult.TrimEnd(CChar(","))
                End If

            End If
            Return Result
        Catch ex As Exception
            Utility.LogRecord(ex, "WebService")
            Result.Success = False
            If (Result.StrResult?.Trim = "") Then
                Result.StrResult = ex.Message
            End If
            Return Result
        Finally
            If DBAz.State <> ConnectionState.Closed Then
                DBAz.Close()
            End If
        End Try
    End Function
#End Region
#End Region

End Class
