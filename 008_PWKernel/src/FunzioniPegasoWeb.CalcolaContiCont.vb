Imports TelnoVan.TelnoVan
Imports TelnoVan

Partial Public Class FunzioniPegasoWeb

    ''' <summary>
    ''' Restituisce il conto standard, il centro e la voce di costo associati ad (una riga di) un documento.
    ''' Ragiona a livello di singolo DocDettaglio e non di testata.
    ''' </summary>
    ''' <param name="DBData">Connessione ODBC al database aziendale attivo.</param>
    ''' <param name="DBDataTran">Riferimento ad eventuale transazione in corso.</param>
    ''' <param name="Ciclo">Tipologia di documento di vendita o di acquisto.</param>
    ''' <param name="TipoRiga">Tipologia di riga documento.</param>
    ''' <param name="ContoStandard">Conto standard input-output (prodotto, voce di spesa, ecc.) (valore da eventualmente aggiungere in Input - custom al codice che puo' arrivare giá popolato ad esempio dall'esterno).</param>
    ''' <param name="CentroDiCosto">Centro di Costo standard su cui configurare la scrittura (configurazione centri del prodotto, voce di spesa, ecc.) (valore da eventualmente aggiungere in Input - custom al codice che puo' arrivare già popolato ad esempio dall'esterno).</param>
    ''' <param name="VoceDiCosto">Voce di Costo standard su cui configurare la scrittura (configurazione centri del prodotto, voce di spesa, ecc.) (valore da eventualmente aggiungere in Input - custom al codice che puo' arrivare già popolato ad esempio dall'esterno).</param>
    ''' <param name="ObjProdVoce">Prodotto o Voce di spesa associati alla riga input.</param>
    ''' <param name="ObjMaga">Magazzino associato alla riga interessata al calcolo della scrittura.</param>
    ''' <param name="Causale">Codice della causale associata in testata al documento.</param>
    ''' <param name="Omaggio">Indica se la riga è omaggio.</param>
    ''' <param name="ScontoPagamento">Indica se la riga è sconto pagamento.</param>
    ''' <param name="ObjElemento">Oggetto Elemento associato al documento.</param>
    ''' <returns>Boolean.</returns>
    ''' <remarks>NOTE => CicloAttivo:
    '''     - Calcolo conti contabili standard formula => CUSTOM 1ST, CM5, F6, CF7, V8;
    '''     - Calcolo Centro Costo standard formula => CUSTOM INPUT 1ST, (se prima riga documento) Conto standard (CUSTOM INPUT 1ST), Conto standard => conto => centro costo associate, CUSTOM INPUT 2ND, CM3, F4, CF5;
    '''     - Calcolo Voce Costo standard formula => CUSTOM INPUT 1ST, (se prima riga documento) Conto standard (CUSTOM INPUT 1ST), Conto standard => conto => voce costo associate, CUSTOM INPUT 2ND, CM3, F4.
    '''   CicloPassivo:
    '''     - Calcolo conti contabili standard formula => CUSTOM 1ST, CM5, F6, CF7, A9;
    '''     - Calcolo Centro Costo standard formula => CUSTOM INPUT 1ST, (se prima riga documento) Conto standard (CUSTOM INPUT 1ST), Conto standard => conto => centro costo associate, CUSTOM INPUT 2ND, CM3, F4, CF5.
    '''   * NON viene effettuata a monte nessuna verifica bloccante sui dati in input =&gt; Questi controlli vengono effettuati sulla singola riga durante l'inserimento di registrazioni contabili.
    ''' </remarks>
    Public Function CalcolaContiCont(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction,
                                     ByVal Ciclo As FunzioniAnagrafiche.TipoCausale, ByVal TipoRiga As TipoRigaCicloAttivo,
                                     ByRef ContoStandard As String, ByRef CentroDiCosto As String, ByRef VoceDiCosto As String,
                                     ByVal ObjProdVoce As Object, ByVal ObjMaga As FunzioniMagazzino.Magazzino, ByVal Causale As String,
                                     ByVal Omaggio As Boolean, ByVal ScontoPagamento As Boolean, ByVal ObjElemento As FunzioniElementi.AnagraficaElementi) As Boolean
        ' Lookups run on a private connection built from Login.DBAziendaString, not on DBData.
        ' They therefore take no part in DBDataTran.
        Dim DBInternal As New Odbc.OdbcConnection
        Try
            DBInternal.ConnectionString = Login.DBAziendaString
            DBInternal.Open()
            'Instanzio un paio di oggetti
            Dim ObjFunzioniAnagrafiche As New FunzioniAnagrafiche(Login)
            Dim ObjFunzioniAnagraficheCoge As New FunzioniAnagraficheCoge(Login)
            Dim ObjFunzioniCespiti As New FunzioniCespiti(Login)
            Dim ObjFunzioniProdotti As New FunzioniProdotti(Login)
            'Recupero installazione contabilita analitica
            Dim ContabilitaAnalitica As Boolean = False
            ' Analytic accounting is read here, but the branches below fill cost centre and cost
            ' item whatever its value.
            If Login.ParametriAziendali.ContainsKey("CONTABILITAANALITICA") AndAlso (Login.ParametriAziendali("CONTABILITAANALITICA") & "").Trim <> "" AndAlso Login.ParametriAziendali("CONTABILITAANALITICA") Then
                ContabilitaAnalitica = Boolean.Parse(Login.ParametriAziendali("CONTABILITAANALITICA"))
            End If
            'Correzione su tipo riga se omaggio o sconto pagamento
            If ScontoPagamento OrElse Omaggio Then TipoRiga = TipoRigaCicloAttivo.Generica
            'Recupero dell'ambito di commercializzazione
            Dim LE As FunzioniAnagrafiche.LocaEst = FunzioniAnagrafiche.LocaEst.Nessuno
            ' The scope is Locale when the customer/supplier nation matches the company nation,
            ' Cee when the nation is flagged EU, and ExtraCee otherwise. An unknown nation aborts
            ' the whole calculation.
            Dim ObjNazione As FunzioniAnagrafiche.Nazione = ObjFunzioniAnagrafiche.RecuperaNazione(DBInternal, ObjElemento.Nazione)
            If ObjNazione.Codice <= 0 Then Throw New Exception("er_RecuperaNazione_" & ObjElemento.Nazione)
            ' Appending "" turns Nothing into an empty string, so Trim cannot fail on a missing
            ' value. The same pattern is used throughout.
            If (ObjNazione.Codice & "").Trim = (Login.NazioneAzienda & "").Trim Then
                LE = FunzioniAnagrafiche.LocaEst.Locale
            Else
                If ObjNazione.UE Then
                    LE = FunzioniAnagrafiche.LocaEst.Cee
                Else
                    LE = FunzioniAnagrafiche.LocaEst.ExtraCee
                End If
            End If
            'Prelevo, se possibile, il record causale associato in testata documento al fine di recuperare dalla stessa eventuali conti contabili ad esso associati, centro e voce di costo.
            Dim ObjCausVend As New FunzioniAnagrafiche.CausaleVendita
            Dim ObjCausAcq As New FunzioniAnagrafiche.CausaleAcquisto
            ' With a blank Causale, ObjCausVend and ObjCausAcq stay as the freshly constructed
            ' instances. For a Ciclo other than Vendita or Acquisto no causale is read at all.
            If (Causale & "").Trim <> "" Then
                If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                    ObjCausVend = ObjFunzioniAnagrafiche.RecuperaCausaleVendita(DBInternal, (Causale & "").Trim)
                    ' A causale code that does not resolve to a record is an error rather than a
                    ' silent fallback.
                    If (ObjCausVend.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleVendita_" & (Causale & "").Trim)
                    End If
                ElseIf Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then
                    ObjCausAcq = ObjFunzioniAnagrafiche.RecuperaCausaleAcquisto(DBInternal, (Causale & "").Trim)
                    If (ObjCausAcq.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleAcquisto_" & (Causale & "").Trim)
                    End If
                End If
            End If
            'Si procede all'individuazione del conto standard da associare al documento.
            Dim ObjContoStandard As New FunzioniAnagraficheCoge.Conto
            ' Defaults are looked up with the corrected TipoRiga and the commercial scope. A Ciclo
            ' of -1 on the result means no default row exists, and that is treated as an error
            ' even when the caller already supplied every value.
            Dim ObjContiContDefault As ContiContDefault = RecuperaContiContDef(DBInternal, Ciclo, TipoRiga, LE, Omaggio, ScontoPagamento, Causale)
            If ObjContiContDefault.Ciclo = -1 Then Throw New Exception("er_RecuperaContiContDef_Ciclo" & Ciclo & "_TipoRiga_" & TipoRiga)

            'FORMULA CICLO ATTIVO =>
            '(CONTO STANDARD/VOCI COSTO)
            '-----------------------------------
            '- Calcolo conti contabili standard formula => CUSTOM 1ST, CM5, F6, CF7, V8;
            '- Calcolo Centro Costo standard formula => CUSTOM INPUT 1ST, (se prima riga documento) Conto standard (CUSTOM INPUT 1ST), Conto standard => conto => centro costo associate, CUSTOM INPUT 2ND, CM3, F4, CF5;
            '- Calcolo Voce Costo standard formula => CUSTOM INPUT 1ST, (se prima riga documento) Conto standard (CUSTOM INPUT 1ST), Conto standard => conto => voce costo associate, CUSTOM INPUT 2ND, CM3, F4.

            'FORMULA CICLO PASSIVO =>
            '(SOLO CONTO STANDARD)
            '-----------------------------------
            '- Calcolo conti contabili standard formula => CUSTOM 1ST, CM5, F6, CF7, A9;
            '- Calcolo Centro Costo standard formula => CUSTOM INPUT 1ST, (se prima riga documento) Conto standard (CUSTOM INPUT 1ST), Conto standard => conto => centro costo associate, CUSTOM INPUT 2ND, CM3, F4, CF5.

            'NOTE => Non viene effettuata a monte nessuna verifica bloccante sui dati in input =>
            'Questi controlli vengono effettuati sulla singola riga durante l'inserimento di registrazioni contabili.

            Select Case TipoRiga
                ' Only these three row-type branches assign anything. Any other TipoRiga leaves
                ' the three outputs as received and still returns True.
                Case TipoRigaCicloAttivo.ArticoloCliente
                    'Individuazione Prodotto/Famiglia associato al Documento
                    Dim ObjProd As FunzioniProdotti.Prodotto = CType(ObjProdVoce, FunzioniProdotti.Prodotto)
                    Dim ObjFam As New FunzioniProdotti.Famiglia
                    ' A product family that cannot be found aborts the method. Products without a
                    ' family skip the family and macro-family steps.
                    If (ObjProd.Famiglia & "").Trim <> "" Then
                        ObjFam = ObjFunzioniProdotti.RecuperaFamiglia(DBInternal, (ObjProd.Famiglia & "").Trim)
                        If (ObjFam.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaFamiglia_" & (ObjProd.Famiglia & "").Trim)
                    End If
                    'Calcolo conti contabili standard
                    'Se il flag cespite del Prodotto e' attivato, allora assumo prioritario il recupero del Conto Standard associato alla scheda Cespite associata.
                    If ObjProd.Cespite Then
                        Dim UsaDitta As Boolean = True
                        'IN CASO POSSIBILE EFFETTUO UNA MATCH E RECUPERO LA PREFERENCE PER USO DITTA CESPITI VS USO DITTA ANAGRAFICHE GENERALI
                        Dim BackParams As Dictionary(Of String, String) = Utility.GetParameters("GestioneCespiti", "", True)
                        If BackParams.ContainsKey("USADITTA") AndAlso BackParams("USADITTA") <> "" Then
                            UsaDitta = Boolean.Parse(BackParams("USADITTA"))
                        End If
                        'PRELIEVO LA SCHEDA CESPITE CON I SUOI DATI E AGGIORNO EVENTUALMENTE IL VALORE DEL CONTO IN INPUT
                        Dim ObjCespite As FunzioniCespiti.Cespite = ObjFunzioniCespiti.PrelevaCespite(DBInternal, (ObjProd.Codice & "").Trim, UsaDitta, FunzioniCommenti.ModalitaRestituzioneNota.Html)
                        ' A blank CodiceProdotto means no asset card matched the product code.
                        If (ObjCespite.CodiceProdotto & "").Trim <> "" AndAlso ObjCespite.Capitalizzato AndAlso (ObjCespite.CategoriaContabile & "").Trim <> "" Then
                            ContoStandard = ObjFunzioniCespiti.RecuperaContoContDaCategCespite(DBInternal, (ObjCespite.CategoriaContabile & "").Trim, UsaDitta)
                        End If
                    End If
                    ' Account order for products is: caller input or asset account, product
                    ' account for the cycle, family, class, customer/supplier counterpart account,
                    ' defaults. Each step runs only while the value is still blank, so moving a
                    ' line changes which source wins.
                    If (ContoStandard & "").Trim = "" Then
                        If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                            ContoStandard = (ObjProd.ContoStandardVendite & "").Trim
                        ElseIf Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then
                            ContoStandard = (ObjProd.ContoStandardAcquisti & "").Trim
                        End If
                        If (ContoStandard & "").Trim = "" Then If (ObjProd.Famiglia & "").Trim <> "" Then If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then ContoStandard = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjProd.Famiglia, "CODICE", "CONTOSTANDARDVENDITE", True, Nothing, "", -1) & "").ToString.Trim Else If Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then ContoStandard = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjProd.Famiglia, "CODICE", "CONTOSTANDARDACQUISTI", True, Nothing, "", -1) & "").ToString.Trim
                        If (ContoStandard & "").Trim = "" Then If (ObjProd.ClasseMerceologica & "").Trim <> "" Then If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then ContoStandard = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjProd.ClasseMerceologica, "CODICE", "CONTOSTANDARDVENDITE", True, Nothing, "", -1) & "").ToString.Trim Else If Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then ContoStandard = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjProd.ClasseMerceologica, "CODICE", "CONTOSTANDARDACQUISTI", True, Nothing, "", -1) & "").ToString.Trim
                        ' The customer/supplier counterpart account is used only when no product,
                        ' family or class account exists.
                        If (ContoStandard & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.ContoContropartita & "").Trim <> "" Then ContoStandard = (ObjElemento.AttributiFinanziari.ContoContropartita & "").Trim
                        If (ContoStandard & "").Trim = "" Then If (ObjContiContDefault.ContoStandard & "").Trim <> "" Then ContoStandard = ObjContiContDefault.ContoStandard
                    End If
                    'Se previsto recupero informazioni di dettaglio sul Conto Standard di riferimento
                    If (ContoStandard & "").Trim <> "" Then ObjContoStandard = ObjFunzioniAnagraficheCoge.RecuperaConto(DBInternal, ContoStandard, False)
                    'Recupero il centro di costo associato in ordine prioritario da => Conto, Elemento, Prodotto, Maga, Causale, ...
                    If (CentroDiCosto & "").Trim = "" Then If (ObjContoStandard.CentroCosto & "").Trim <> "" Then CentroDiCosto = ObjContoStandard.CentroCosto
                    ' Customer/supplier centre ranks above the product's own centre.
                    If (CentroDiCosto & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = (ObjElemento.AttributiFinanziari.CentroDiCosto & "").Trim
                    If (CentroDiCosto & "").Trim = "" Then If (ObjProd.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = (ObjProd.CentroDiCosto & "").Trim
                    ' The macro-family is reachable only through the family, because ObjFam is
                    ' filled only when the product has a family.
                    If (CentroDiCosto & "").Trim = "" AndAlso (ObjProd.Famiglia & "").Trim <> "" Then
                        CentroDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjProd.Famiglia, "CODICE", "CENTRODICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                        If (CentroDiCosto & "").Trim = "" Then If (ObjFam.macroFamiglia & "").Trim <> "" Then CentroDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_macfam", (ObjFam.macroFamiglia & "").Trim, "CODICE", "CENTRODICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                    End If
                    If (CentroDiCosto & "").Trim = "" Then If (ObjProd.ClasseMerceologica & "").Trim <> "" Then CentroDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", (ObjProd.ClasseMerceologica & "").Trim, "CODICE", "CENTRODICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                    If (CentroDiCosto & "").Trim = "" Then If (ObjMaga.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = (ObjMaga.CentroDiCosto & "").Trim
                    ' The causale step can assign a blank value. The defaults step below still
                    ' runs in that case, since it tests the value again.
                    If (CentroDiCosto & "").Trim = "" Then If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then CentroDiCosto = ObjCausVend.CentroDiCosto Else If Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then CentroDiCosto = ObjCausAcq.CentroDiCosto
                    If (CentroDiCosto & "").Trim = "" Then If (ObjContiContDefault.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = ObjContiContDefault.CentroDiCosto
                    'Recupero la voce di costo associata in ordine prioritario da => Conto, Elemento, Prodotto, Maga, Causale, ...
                    If (VoceDiCosto & "").Trim = "" Then If (ObjContoStandard.VoceCosto & "").Trim <> "" Then VoceDiCosto = ObjContoStandard.VoceCosto
                    If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                        If (VoceDiCosto & "").Trim = "" Then If (ObjProd.VoceDiCosto & "").Trim <> "" Then VoceDiCosto = (ObjProd.VoceDiCosto & "").Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjProd.Famiglia & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjProd.Famiglia, "CODICE", "VOCEDIRICAVO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjProd.Famiglia & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjProd.Famiglia, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then
                            If (ObjFam.macroFamiglia & "").Trim <> "" Then
                                VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_macfam", (ObjFam.macroFamiglia & "").Trim, "CODICE", "VOCEDIRICAVO", True, Nothing, "", -1) & "").ToString.Trim
                                If (VoceDiCosto & "").Trim = "" Then
                                    VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_macfam", (ObjFam.macroFamiglia & "").Trim, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                                End If
                            End If
                        End If
                        If (VoceDiCosto & "").Trim = "" Then If (ObjProd.ClasseMerceologica & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjProd.ClasseMerceologica, "CODICE", "VOCEDIRICAVO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjProd.ClasseMerceologica & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjProd.ClasseMerceologica, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                    Else
                        If (VoceDiCosto & "").Trim = "" Then If (ObjProd.VoceDiCosto & "").Trim <> "" Then VoceDiCosto = (ObjProd.VoceDiCosto & "").Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjProd.Famiglia & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjProd.Famiglia, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjFam.macroFamiglia & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_macfam", (ObjFam.macroFamiglia & "").Trim, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjProd.ClasseMerceologica & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjProd.ClasseMerceologica, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                    End If
                    If (VoceDiCosto & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.VCostoStd & "").Trim <> "" Then VoceDiCosto = (ObjElemento.AttributiFinanziari.VCostoStd & "").Trim
                    ' Only the sales causale supplies a cost item. Purchase rows go straight from
                    ' the supplier to the defaults.
                    If (VoceDiCosto & "").Trim = "" Then If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then VoceDiCosto = ObjCausVend.VoceDiCosto
                    If (VoceDiCosto & "").Trim = "" Then If (ObjContiContDefault.VoceDiCosto & "").Trim <> "" Then VoceDiCosto = ObjContiContDefault.VoceDiCosto
                ' Generic and local rows have no item. The account comes from the
                ' customer/supplier counterpart or the defaults, and the centre skips every
                ' product level.
                Case TipoRigaCicloAttivo.Generica, TipoRigaCicloAttivo.Locale
                    'Calcolo conti contabili standard
                    If (ContoStandard & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.ContoContropartita & "").Trim <> "" Then ContoStandard = (ObjElemento.AttributiFinanziari.ContoContropartita & "").Trim
                    If (ContoStandard & "").Trim = "" Then If (ObjContiContDefault.ContoStandard & "").Trim <> "" Then ContoStandard = ObjContiContDefault.ContoStandard
                    'Se previsto recupero informazioni di dettaglio sul Conto Standard di riferimento
                    If (ContoStandard & "").Trim <> "" Then ObjContoStandard = ObjFunzioniAnagraficheCoge.RecuperaConto(DBInternal, ContoStandard, False)
                    'Recupero il centro di costo associato in ordine prioritario da => Conto, Elemento, Maga, Causale, ...
                    If (CentroDiCosto & "").Trim = "" Then If (ObjContoStandard.CentroCosto & "").Trim <> "" Then CentroDiCosto = ObjContoStandard.CentroCosto
                    If (CentroDiCosto & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = (ObjElemento.AttributiFinanziari.CentroDiCosto & "").Trim
                    If (CentroDiCosto & "").Trim = "" Then If (ObjMaga.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = (ObjMaga.CentroDiCosto & "").Trim
                    ' Here the causale centre is read only when a causale code was given.
                    If (CentroDiCosto & "").Trim = "" Then If (Causale & "").Trim <> "" Then If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then CentroDiCosto = ObjCausVend.CentroDiCosto Else If Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then CentroDiCosto = ObjCausAcq.CentroDiCosto
                    If (CentroDiCosto & "").Trim = "" Then If (ObjContiContDefault.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = ObjContiContDefault.CentroDiCosto
                    'Recupero la voce di costo associata in ordine prioritario da => Conto, Elemento, Causale, ...
                    If (VoceDiCosto & "").Trim = "" Then If (ObjContoStandard.VoceCosto & "").Trim <> "" Then VoceDiCosto = ObjContoStandard.VoceCosto
                    If (VoceDiCosto & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.VCostoStd & "").Trim <> "" Then VoceDiCosto = (ObjElemento.AttributiFinanziari.VCostoStd & "").Trim
                    ' As for products, only a sales causale supplies the cost item.
                    If (VoceDiCosto & "").Trim = "" Then If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then VoceDiCosto = ObjCausVend.VoceDiCosto
                    If (VoceDiCosto & "").Trim = "" Then If (ObjContiContDefault.VoceDiCosto & "").Trim <> "" Then VoceDiCosto = ObjContiContDefault.VoceDiCosto
                ' Expense items follow the product chain, except that there is no asset check.
                ' Their family and class are read from the same product family and class tables.
                Case TipoRigaCicloAttivo.VoceDiSpesa
                    'Individuazione Voce di Spesa/Famiglia associato al Documento
                    Dim ObjVoceSpesa As FunzioniAnagrafiche.VoceDiSpesa = CType(ObjProdVoce, FunzioniAnagrafiche.VoceDiSpesa)
                    Dim ObjFam As New FunzioniProdotti.Famiglia
                    If (ObjVoceSpesa.Famiglia & "").Trim <> "" Then
                        ObjFam = ObjFunzioniProdotti.RecuperaFamiglia(DBInternal, (ObjVoceSpesa.Famiglia & "").Trim)
                        ' An expense family that cannot be found aborts the method.
                        If (ObjFam.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaFamiglia_" & (ObjVoceSpesa.Famiglia & "").Trim)
                    End If
                    'Calcolo conti contabili standard
                    If (ContoStandard & "").Trim = "" Then
                        If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                            If (ObjVoceSpesa.ContoStandardVendite & "").Trim <> "" Then ContoStandard = (ObjVoceSpesa.ContoStandardVendite & "").Trim
                        ElseIf Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then
                            If (ObjVoceSpesa.ContoStandardAcquisti & "").Trim <> "" Then ContoStandard = (ObjVoceSpesa.ContoStandardAcquisti & "").Trim
                        End If
                        If (ContoStandard & "").Trim = "" Then
                            If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                                If (ObjVoceSpesa.Famiglia & "").Trim <> "" Then ContoStandard = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjVoceSpesa.Famiglia, "CODICE", "CONTOSTANDARDVENDITE", True, Nothing, "", -1) & "").ToString.Trim
                            ElseIf Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then
                                If (ObjVoceSpesa.Famiglia & "").Trim <> "" Then ContoStandard = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjVoceSpesa.Famiglia, "CODICE", "CONTOSTANDARDACQUISTI", True, Nothing, "", -1) & "").ToString.Trim
                            End If
                        End If
                        If (ContoStandard & "").Trim = "" Then
                            If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                                If (ObjVoceSpesa.ClasseMerceologica & "").Trim <> "" Then ContoStandard = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjVoceSpesa.ClasseMerceologica, "CODICE", "CONTOSTANDARDVENDITE", True, Nothing, "", -1) & "").ToString.Trim
                            ElseIf Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then
                                If (ObjVoceSpesa.ClasseMerceologica & "").Trim <> "" Then ContoStandard = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjVoceSpesa.ClasseMerceologica, "CODICE", "CONTOSTANDARDACQUISTI", True, Nothing, "", -1) & "").ToString.Trim
                            End If
                        End If
                        If (ContoStandard & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.ContoContropartita & "").Trim <> "" Then ContoStandard = (ObjElemento.AttributiFinanziari.ContoContropartita & "").Trim
                        If (ContoStandard & "").Trim = "" Then If (ObjContiContDefault.ContoStandard & "").Trim <> "" Then ContoStandard = ObjContiContDefault.ContoStandard
                    End If
                    'Se previsto recupero informazioni di dettaglio sul Conto Standard di riferimento
                    If (ContoStandard & "").Trim <> "" Then ObjContoStandard = ObjFunzioniAnagraficheCoge.RecuperaConto(DBInternal, ContoStandard, False)
                    'Recupero il centro di costo associato in ordine prioritario da => Conto, Elemento, Voce Spesa, Famiglia, Causale, ...
                    If (CentroDiCosto & "").Trim = "" Then If (ObjContoStandard.CentroCosto & "").Trim <> "" Then CentroDiCosto = ObjContoStandard.CentroCosto
                    If (CentroDiCosto & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = (ObjElemento.AttributiFinanziari.CentroDiCosto & "").Trim
                    If (CentroDiCosto & "").Trim = "" Then If (ObjVoceSpesa.CentrodiCosto & "").Trim <> "" Then CentroDiCosto = (ObjVoceSpesa.CentrodiCosto & "").Trim
                    ' The family centre is looked up by the resolved family code, and the
                    ' macro-family is tried only when that family exists.
                    If (CentroDiCosto & "").Trim = "" Then
                        If (ObjFam.Codice & "").Trim <> "" Then
                            CentroDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_fam", (ObjFam.Codice & "").Trim, "CODICE", "CENTRODICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                            If (CentroDiCosto & "").Trim = "" Then If (ObjFam.macroFamiglia & "").Trim <> "" Then CentroDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_macfam", (ObjFam.macroFamiglia & "").Trim, "CODICE", "CENTRODICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                        End If
                    End If
                    If (CentroDiCosto & "").Trim = "" Then If (ObjVoceSpesa.ClasseMerceologica & "").Trim <> "" Then CentroDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", (ObjVoceSpesa.ClasseMerceologica & "").Trim, "CODICE", "CENTRODICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                    If (CentroDiCosto & "").Trim = "" Then If (ObjMaga.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = (ObjMaga.CentroDiCosto & "").Trim
                    If (CentroDiCosto & "").Trim = "" Then If (Causale & "").Trim <> "" Then If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then CentroDiCosto = ObjCausVend.CentroDiCosto Else If Ciclo = FunzioniAnagrafiche.TipoCausale.Acquisto Then CentroDiCosto = ObjCausAcq.CentroDiCosto
                    If (CentroDiCosto & "").Trim = "" Then If (ObjContiContDefault.CentroDiCosto & "").Trim <> "" Then CentroDiCosto = ObjContiContDefault.CentroDiCosto
                    'Recupero la voce di costo associata in ordine prioritario da => Conto, Elemento, Voce Spesa, Famiglia, Causale, ...
                    If (VoceDiCosto & "").Trim = "" Then If (ObjContoStandard.VoceCosto & "").Trim <> "" Then VoceDiCosto = ObjContoStandard.VoceCosto
                    ' As for products, sales rows try the revenue item before the cost item at
                    ' each level. Purchase rows read only the cost item.
                    If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then
                        If (VoceDiCosto & "").Trim = "" Then If (ObjVoceSpesa.VoceDiCosto & "").Trim <> "" Then VoceDiCosto = (ObjVoceSpesa.VoceDiCosto & "").Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjVoceSpesa.Famiglia & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjVoceSpesa.Famiglia, "CODICE", "VOCEDIRICAVO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjVoceSpesa.Famiglia & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjVoceSpesa.Famiglia, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then
                            If (ObjFam.macroFamiglia & "").Trim <> "" Then
                                VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_macfam", (ObjFam.macroFamiglia & "").Trim, "CODICE", "VOCEDIRICAVO", True, Nothing, "", -1) & "").ToString.Trim
                                If (VoceDiCosto & "").Trim = "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_macfam", (ObjFam.macroFamiglia & "").Trim, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                            End If
                        End If
                        If (VoceDiCosto & "").Trim = "" Then If (ObjVoceSpesa.ClasseMerceologica & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjVoceSpesa.ClasseMerceologica, "CODICE", "VOCEDIRICAVO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjVoceSpesa.ClasseMerceologica & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjVoceSpesa.ClasseMerceologica, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                    Else
                        If (VoceDiCosto & "").Trim = "" Then If (ObjVoceSpesa.VoceDiCosto & "").Trim <> "" Then VoceDiCosto = (ObjVoceSpesa.VoceDiCosto & "").Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjVoceSpesa.Famiglia & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_fam", ObjVoceSpesa.Famiglia, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjFam.macroFamiglia & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_macfam", (ObjFam.macroFamiglia & "").Trim, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                        If (VoceDiCosto & "").Trim = "" Then If (ObjVoceSpesa.ClasseMerceologica & "").Trim <> "" Then VoceDiCosto = (Utility.GetCodeValue(DBInternal, "an_prod_clsme", ObjVoceSpesa.ClasseMerceologica, "CODICE", "VOCEDICOSTO", True, Nothing, "", -1) & "").ToString.Trim
                    End If
                    If (VoceDiCosto & "").Trim = "" Then If (ObjElemento.AttributiFinanziari.VCostoStd & "").Trim <> "" Then VoceDiCosto = (ObjElemento.AttributiFinanziari.VCostoStd & "").Trim
                    If (VoceDiCosto & "").Trim = "" Then If Ciclo = FunzioniAnagrafiche.TipoCausale.Vendita Then VoceDiCosto = ObjCausVend.VoceDiCosto
                    If (VoceDiCosto & "").Trim = "" Then If (ObjContiContDefault.VoceDiCosto & "").Trim <> "" Then VoceDiCosto = ObjContiContDefault.VoceDiCosto
            End Select

            'Chiusura della connessione
            DBInternal.Close() : Return True
        Catch Ex As Exception
            ' Any failure, including lookups that throw on a missing nation, causale, family or
            ' defaults, is logged and reported as False. The ByRef outputs may already hold values
            ' assigned before the failure, so callers must not use them when False is returned.
            Utility.LogRecord(Ex, Login.Utente) : Return False
        Finally
            ' This runs after both success and failure, so the private connection is never left
            ' open.
            If DBInternal.State <> ConnectionState.Closed Then DBInternal.Close()
        End Try
    End Function

End Class
