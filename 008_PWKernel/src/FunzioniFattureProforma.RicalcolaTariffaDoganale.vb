' Recalculates the customs-tariff breakdown of a proforma invoice and stores it as tariff rows,
' plus an optional footer note. It reloads the header and the holder's master data, deletes the
' invoice's existing tariff rows, and then scans the invoice lines. It does this only when the
' holder's nation differs from the company nation. Product and tare lines are grouped by a
' "tariff-madein" key into parallel hashtables of weight, quantity and taxable amount. Accessory
' expenses flagged for splitting are spread over the groups in proportion to each group's taxable
' amount. Each group becomes one dt_fatpro_tarif row and one paragraph of a localized description.
' A program-generated footer note is rewritten from that description only when a company parameter
' enables it.
Imports System.Data.Odbc
Imports TelnoVan

Partial Public Class FunzioniFattureProforma

#Region "Funzioni esportate"

#Region "Integrità Dati"

    ''' <summary>
    ''' Funzione che ricalcola le tariffe doganali della fattura proforma.
    ''' Viene calcolata sulla base degli importi di riga quando la nazione dell'intestatario è diversa da quella principale aziendale.
    ''' Le voci di spesa da suddividere tra le tariffe doganali vengono ripartite in proporzione all'imponibile di ogni tariffa.
    ''' </summary>
    ''' <param name="DBdata">Connessione odbc al dbdato da utilizzare</param>
    ''' <param name="DBdataTran">Transazione attivata sul DB</param>
    ''' <param name="DBdataRead">Connessione alla base dati da utilizzare</param>
    ''' <param name="ChiaveFattura">Chiave della fattura da aggiornare</param>
    ''' <returns>True se l'operazione è andata a buon fine, altrimenti False</returns>
    Public Function RicalcolaTariffaDoganale(ByRef DBdata As Odbc.OdbcConnection, ByRef DBdataTran As Odbc.OdbcTransaction, ByRef DBdataRead As Odbc.OdbcConnection, ByVal ChiaveFattura As Integer) As Boolean

        ' Every failure, including the coded "er_..." exceptions thrown below, ends in the Catch,
        ' which logs the error and returns False. Writes already made on DBdataTran are not
        ' reverted here.
        Try

            Dim scmd As OdbcCommand

            Dim NumeroRiga As Integer

            Dim ParametriAziendali As Dictionary(Of String, String)
            Dim NumeroDecimaliValori As Integer
            Dim FunzioneAnagrafiche As FunzioniAnagrafiche
            Dim CampiCombinazione As String
            Dim SommaImporto As Decimal
            Dim Dizionario As Dictionary(Of String, String)
            Dim FunzioniLingue As FunzioniLingue
            Dim Descrizione As String
            Dim Nota1 As String
            Dim FunzioneElementi As FunzioniElementi
            Dim OpzioneValAziendPro As Boolean
            Dim ListaImballi As ArrayList
            Dim FunzioneProdotti As FunzioniProdotti
            Dim Prodotto As FunzioniProdotti.Prodotto
            Dim PesoImballatoTariffa As Decimal
            Dim NotePiede As ArrayList
            Dim RicercaNotaTariffa As Boolean
            Dim RigheFatturaProforma As ArrayList
            Dim RigaFatturaProforma As RigaFatturaProforma
            Dim ImballoRiga As ImballoRigaFattura
            Dim TestataFatturaProforma As TestataFatturaProforma
            Dim VoceSpesa As FunzioniAnagrafiche.VoceDiSpesa
            Dim TotaleImportoTariffaUni As Decimal
            Dim TotaleImportoTariffaUniValAziend As Decimal
            Dim AnagraficaElementi As FunzioniElementi.AnagraficaElementi
            Dim PesoLordo As Decimal
            Dim TotaleTariffaEsclusa As Decimal
            Dim TotaleTariffaEsclusaValAziend As Decimal
            Dim TotaleMetodoCalcolo2 As Decimal
            ' These five hashtables share the same "tariff-madein" key, so a key found in one is
            ' present in all of them. Values are boxed Decimals and are read back by key when rows
            ' are inserted.
            Dim HashPesoNettoTariffa As System.Collections.Hashtable
            Dim PesoLordoTariffa As System.Collections.Hashtable
            Dim ImponibileTariffa As System.Collections.Hashtable
            Dim ImponibileTariffaValAziend As System.Collections.Hashtable
            Dim QuantitaTariffa As System.Collections.Hashtable
            ' Keeps the keys in the order they were first met. This order decides which tariff is
            ' written last, and the last tariff receives the remainders of the proportional split.
            Dim KeyTariffeDoganali As ArrayList
            ' Holds the key of the last product or tare line processed. Any rounding difference
            ' from the reconciliation step is added to this group.
            Dim IdTariffaDoganale As String

            'verifico la validità della licenza
            If Not Login.validLicense Then
                ' The message is an error code, not display text. Like every other exception here,
                ' it is caught below and turned into a False return.
                Throw New Exception("er_validLicense")
            End If

            'Recupero la testata della Fattura
            TestataFatturaProforma = RecuperaTestataFatturaProforma(DBdata, DBdataTran, ChiaveFattura)

            ' A header key of zero or less means the invoice was not found.
            If TestataFatturaProforma.Chiave <= 0 Then
                Throw New Exception("er_RecuperaTestataFatturaProforma" & "_" & ChiaveFattura)

            End If

            'recupero i parametri aziendali della gestione fatture di vendita
            ParametriAziendali = Utility.GetParameters("GestioneFattureVendita", "", True)

            'leggo il parametro aziendale che identifica il numero di decimali da utilizzare per i valori all'interno 
            'della descrizione delle tariffe doganali 
            NumeroDecimaliValori = 2
            ' Without the parameter, or with a blank value, descriptions use 2 decimals. A
            ' non-numeric value makes Integer.Parse throw, and the function then returns False.
            If ParametriAziendali.ContainsKey("NUMERODECIMALIVALORI") Then
                If ParametriAziendali("NUMERODECIMALIVALORI").ToString().Trim() <> "" Then
                    NumeroDecimaliValori = Integer.Parse(ParametriAziendali("NUMERODECIMALIVALORI"))
                End If
            End If

            'recupero un'istanza della classe funzioni anagrafiche
            FunzioneAnagrafiche = New FunzioniAnagrafiche(Login)
            FunzioneElementi = New FunzioniElementi(Login)
            FunzioneProdotti = New FunzioniProdotti(Login)
            FunzioniLingue = New FunzioniLingue(Login)

            CampiCombinazione = ""
            'identifico l'intestatario dell'ordine e recupero dall'indirizzario la nazione 
            AnagraficaElementi = FunzioneElementi.PrelevaAnagraficaElementi(DBdata, DBdataTran, TestataFatturaProforma.IntestatarioOriginale, _
                                                                            FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare, False, False, False, False, False)

            ' A blank code means the invoice holder could not be loaded. The nation and language
            ' needed below would then be missing.
            If AnagraficaElementi.Codice.Trim() = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi" & "_" & TestataFatturaProforma.IntestatarioOriginale)
            End If

            'inizializzo le variabili che utilizzo 
            TotaleImportoTariffaUni = 0
            TotaleImportoTariffaUniValAziend = 0
            VoceSpesa = New FunzioniAnagrafiche.VoceDiSpesa()
            TotaleTariffaEsclusa = 0
            TotaleTariffaEsclusaValAziend = 0
            HashPesoNettoTariffa = New Hashtable
            PesoLordoTariffa = New Hashtable
            ImponibileTariffa = New Hashtable
            ImponibileTariffaValAziend = New Hashtable
            QuantitaTariffa = New Hashtable
            TotaleMetodoCalcolo2 = 0
            PesoLordo = 0
            KeyTariffeDoganali = New ArrayList

            IdTariffaDoganale = ""

            'elimino la Tariffa Doganale all'interno della Fattura
            If EliminaTariffaDoganaleDaKFattura(DBdata, DBdataTran, TestataFatturaProforma.Chiave) = False Then
                ' Existing tariff rows are deleted before new ones are inserted, so repeated calls
                ' replace the rows rather than add to them.
                Throw New Exception("er_EliminaTariffaDoganaleDaKFattura" & "_" & TestataFatturaProforma.Chiave)
            End If

            ' Lines are read inside the same transaction, so they reflect any uncommitted changes
            ' the caller made on DBdataTran.
            RigheFatturaProforma = RecuperaRigheFatturaProforma(DBdata, DBdataTran, TestataFatturaProforma.Chiave, "", _
                                                          False, FunzioniCommenti.ModalitaRestituzioneNota.Html, "")

            'recupero le righe di Fattura
            If RigheFatturaProforma IsNot Nothing AndAlso RigheFatturaProforma IsNot DBNull.Value AndAlso RigheFatturaProforma.Count > 0 Then

                ' Only product and tare lines feed the groups, and only when the holder's nation
                ' is not the company nation. Deposit and accessory-expense lines feed the expense
                ' totals. Other line types, and every line when the nations match, are ignored. In
                ' that case no rows and no description are produced.
                For Each _RigaFattura As RigaFatturaProforma In RigheFatturaProforma

                    RigaFatturaProforma = _RigaFattura

                    'verifico se la nazione del destinatario è diversa da quella principale aziendale.
                    'Se è così, recupero solo le righe di tipo prodotto e tara 
                    If AnagraficaElementi.Nazione <> Login.NazioneAzienda _
                        AndAlso (RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto OrElse _
                                 RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Tara) Then

                        'Non devono essere omaggi 
                        If RigaFatturaProforma.Omaggio = False Then

                            ' For example, tariff "84713000" with made-in "CN" gives the key
                            ' "84713000-CN". Later the key is split on "-" to get back the code
                            ' (index 0) and the origin (index 1).
                            CampiCombinazione = RigaFatturaProforma.TariffaDoganale.ToString().Trim() & "-" & RigaFatturaProforma.MadeIn.Trim()

                            'memorizzo la chiave della tariffa doganale da utilizzare 
                            IdTariffaDoganale = CampiCombinazione

                            ' Each key is stored once, even when many lines share it.
                            If KeyTariffeDoganali.Contains(CampiCombinazione) = False Then
                                KeyTariffeDoganali.Add(CampiCombinazione)
                            End If

                            'verifico se ho già inserito il peso lordo calcolato 
                            If PesoLordoTariffa.ContainsKey(CampiCombinazione) Then

                                ' This table sums only the line weights, with no packaging.
                                PesoLordoTariffa(CampiCombinazione) +=
                                    RigaFatturaProforma.Peso

                            Else
                                PesoLordoTariffa.Add(CampiCombinazione, RigaFatturaProforma.Peso)
                            End If

                            'verifico se ho già inserito il peso netto calcolato 
                            If HashPesoNettoTariffa.ContainsKey(CampiCombinazione) Then

                                ' This table sums the line weights plus the weight of the
                                ' packaging attached to each line.
                                PesoLordo = HashPesoNettoTariffa(CampiCombinazione)
                                PesoLordo += RigaFatturaProforma.Peso

                                'calcolo eventuali imballi collegati e li sommo 
                                ListaImballi = RecuperaImballiRigaFattura(DBdata, DBdataTran, RigaFatturaProforma.Chiave)

                                If ListaImballi IsNot Nothing AndAlso ListaImballi.Count > 0 Then

                                    For Each Component As ImballoRigaFattura In ListaImballi
                                        ImballoRiga = Component

                                        If ImballoRiga.CodiceComponente.Trim() <> "" Then

                                            ' Packaging products are read through DBdataRead,
                                            ' outside the transaction. A component that cannot be
                                            ' found aborts the whole recalculation.
                                            Prodotto = FunzioneProdotti.PrelevaProdotto(DBdataRead, ImballoRiga.CodiceComponente, False, False)

                                            If Prodotto.Codice.Trim() = "" Then
                                                Throw New Exception("er_PrelevaProdotto")
                                            End If

                                            ' The packaging weight is converted by its unit of
                                            ' measure before being multiplied. For example, 4
                                            ' boxes of converted weight 0.25 add 1.00 to the
                                            ' group.
                                            PesoImballatoTariffa = Utility.ConversionePesoProdotti(DBdataRead, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                                            PesoLordo += ImballoRiga.QuantitaImballi * PesoImballatoTariffa

                                        End If
                                    Next

                                End If

                                HashPesoNettoTariffa(CampiCombinazione) = PesoLordo
                            Else

                                ' This is the first line for this key, so the running weight
                                ' starts from this line alone. The packaging loop below is the
                                ' same as in the branch above.
                                PesoLordo = RigaFatturaProforma.Peso

                                'calcolo eventuali imballi collegati e li sommo 
                                ListaImballi = RecuperaImballiRigaFattura(DBdata, DBdataTran, RigaFatturaProforma.Chiave)

                                If ListaImballi IsNot Nothing AndAlso ListaImballi.Count > 0 Then

                                    For Each Component As ImballoRigaFattura In ListaImballi
                                        ImballoRiga = Component

                                        If ImballoRiga.CodiceComponente.Trim() <> "" Then

                                            Prodotto = FunzioneProdotti.PrelevaProdotto(DBdataRead, ImballoRiga.CodiceComponente, False, False)

                                            If Prodotto.Codice.Trim() = "" Then
                                                Throw New Exception("er_PrelevaProdotto")
                                            End If

                                            PesoImballatoTariffa = Utility.ConversionePesoProdotti(DBdataRead, Prodotto.UnitaMisuraPeso, Prodotto.Peso)
                                            PesoLordo += ImballoRiga.QuantitaImballi * PesoImballatoTariffa

                                        End If
                                    Next

                                End If

                                ' Add is used here because the key is known to be absent. Using
                                ' Add on an existing key would throw.
                                HashPesoNettoTariffa.Add(CampiCombinazione, PesoLordo)
                            End If

                            'verifico se ho già inserito la quantità impegnata  
                            If QuantitaTariffa.ContainsKey(CampiCombinazione) Then

                                ' Line quantities are summed as they are, whatever their unit of
                                ' measure.
                                QuantitaTariffa(CampiCombinazione) +=
                                    RigaFatturaProforma.Quantita

                            Else
                                QuantitaTariffa.Add(CampiCombinazione, RigaFatturaProforma.Quantita)
                            End If

                            If ImponibileTariffa.ContainsKey(CampiCombinazione) Then

                                ' Each line amount is rounded to 2 decimals before it is summed.
                                ' The group total and the grand total are therefore sums of
                                ' rounded amounts, which is what the header reconciliation
                                ' compares.
                                ImponibileTariffa(CampiCombinazione) +=
                                    Math.Round(RigaFatturaProforma.VaTot, 2, MidpointRounding.AwayFromZero)

                                TotaleImportoTariffaUni +=
                                    Math.Round(RigaFatturaProforma.VaTot, 2, MidpointRounding.AwayFromZero)

                            Else
                                ImponibileTariffa.Add(CampiCombinazione, Math.Round(RigaFatturaProforma.VaTot, 2, MidpointRounding.AwayFromZero))

                                TotaleImportoTariffaUni +=
                                    Math.Round(RigaFatturaProforma.VaTot, 2, MidpointRounding.AwayFromZero)

                            End If

                            'Stesso discorso anche per l'importo in valuta aziendale
                            If ImponibileTariffaValAziend.ContainsKey(CampiCombinazione) Then

                                ' This is the same accumulation using the line amount in company
                                ' currency. The reconciliation and the description text use these
                                ' figures.
                                ImponibileTariffaValAziend(CampiCombinazione) +=
                                    Math.Round(RigaFatturaProforma.VaTotVa, 2, MidpointRounding.AwayFromZero)

                                TotaleImportoTariffaUniValAziend +=
                                    Math.Round(RigaFatturaProforma.VaTotVa, 2, MidpointRounding.AwayFromZero)

                            Else
                                ImponibileTariffaValAziend.Add(CampiCombinazione, Math.Round(RigaFatturaProforma.VaTotVa, 2, MidpointRounding.AwayFromZero))

                                TotaleImportoTariffaUniValAziend +=
                                    Math.Round(RigaFatturaProforma.VaTotVa, 2, MidpointRounding.AwayFromZero)

                            End If

                        End If

                    ElseIf AnagraficaElementi.Nazione <> Login.NazioneAzienda AndAlso _
                        (RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Cauzione OrElse _
                         RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceSpesaAccessorie) Then

                        ' Free-of-charge deposit and expense lines add nothing to any total.
                        If RigaFatturaProforma.Omaggio = False Then

                            'per le voci di spesa accessorie verifico se devono essere suddivise tra le tariffe doganali
                            If RigaFatturaProforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.VoceSpesaAccessorie Then

                                'recupero la tipologia della voce di spesa 
                                VoceSpesa = FunzioneAnagrafiche.RecuperaVoceDiSpesa(DBdataRead, RigaFatturaProforma.Prodotto)

                                ' An expense line whose code is not found in the expense master
                                ' aborts the recalculation.
                                If VoceSpesa.Codice.Trim() = "" Then
                                    Throw New Exception("er_RecuperaVoceDiSpesa" & "_" & RigaFatturaProforma.Prodotto)
                                End If

                                'verifico se la voce di spesa deve essere suddivisa tra le varie Tariffe doganali della Fattura. In tal caso sommo il suo valore
                                'alla variabile TotaleTariffaEsclusa
                                If VoceSpesa.SuddividiTarifDogana = True Then

                                    ' Expenses marked for splitting are collected in both document
                                    ' currency (Prezzo) and company currency (PrezzoValAzienda).
                                    ' The tariff loop later spreads them over the groups.
                                    TotaleTariffaEsclusa += Math.Round(RigaFatturaProforma.Prezzo, 2, MidpointRounding.AwayFromZero)

                                    TotaleTariffaEsclusaValAziend += Math.Round(RigaFatturaProforma.PrezzoValAzienda, 2, MidpointRounding.AwayFromZero)

                                Else

                                    ' Expenses that are not split are summed in company currency
                                    ' only. They take part in the header reconciliation but are
                                    ' not added to any tariff.
                                    TotaleMetodoCalcolo2 += Math.Round(RigaFatturaProforma.PrezzoValAzienda, 2, MidpointRounding.AwayFromZero)

                                End If

                            Else

                                ' Deposit lines are handled the same way as expenses that are not
                                ' split.
                                TotaleMetodoCalcolo2 += Math.Round(RigaFatturaProforma.PrezzoValAzienda, 2, MidpointRounding.AwayFromZero)

                            End If

                        End If

                    End If
                Next

            End If

            'Verifico se ci sono differenze generate da arrotondamento e le sommo al valore dell'imponibile
            If ImponibileTariffa.Count > 0 Then

                ' The grouped amounts plus both expense totals, all in company currency, should
                ' equal the header total. No check is made when there are no tariff groups.
                If TotaleImportoTariffaUniValAziend + TotaleTariffaEsclusaValAziend + TotaleMetodoCalcolo2 <> TestataFatturaProforma.TotaleValAzienda Then

                    ' For example, a header total of 1000.01 against sums of 1000.00 gives
                    ' SommaImporto = 0.01.
                    SommaImporto = TestataFatturaProforma.TotaleValAzienda - (TotaleImportoTariffaUniValAziend + TotaleTariffaEsclusaValAziend + TotaleMetodoCalcolo2)

                    ' Differences larger than two cents are treated as a real mismatch, not
                    ' rounding, and abort the recalculation.
                    If SommaImporto < -0.02 OrElse SommaImporto > 0.02 Then
                        Throw New Exception("er_Differenza_Arrotondamento_Eccessivo" & "_" & TestataFatturaProforma.Chiave)
                    End If

                    If ImponibileTariffa IsNot Nothing AndAlso ImponibileTariffa IsNot DBNull.Value AndAlso ImponibileTariffa.Count > 0 Then

                        ' The small difference goes to the group of the last product or tare line
                        ' scanned. It is added to both the document-currency and the
                        ' company-currency taxable amounts.
                        ImponibileTariffaValAziend(IdTariffaDoganale) += SommaImporto
                        ImponibileTariffa(IdTariffaDoganale) += SommaImporto

                    End If

                End If

            End If

            ' The dictionary supplies the localized headings. The holder's language is tried
            ' first, then a fallback language.
            Dizionario = Nothing

            'imposto il codice della lingua per i dizionari da caricare 
            If AnagraficaElementi.Lingua <> "" Then

                ' The language code is lower-cased before lookup. A missing dictionary for that
                ' language yields Nothing, which triggers the fallback below.
                Dizionario =
                    Utility.GetDictionary(AnagraficaElementi.Lingua.ToLower(),
                                          Login.RootPath & "\PWNET\Applications\GestioneFattureVendita\Dictionary",
                                          "application")

                'se il dizionario della lingua non esiste utilizzo quello inglese o quello italiano
                If Dizionario Is Nothing Then

                    'imposto la lingua inglese quale lingua di default. Se la nazione è l'italia o non è impostata utilizzo la lingua Italiana
                    If AnagraficaElementi.Nazione <> 0 AndAlso AnagraficaElementi.Nazione <> 82 Then
                        ' English is used when the holder has a nation set that is not code 82.
                        ' Otherwise Italian is used.
                        Dizionario =
                                Utility.GetDictionary("en",
                                                      Login.RootPath & "\PWNET\Applications\GestioneFattureVendita\Dictionary",
                                                      "application")

                    Else

                        Dizionario =
                                Utility.GetDictionary("it",
                                                      Login.RootPath & "\PWNET\Applications\GestioneFattureVendita\Dictionary",
                                                      "application")

                    End If

                End If
            Else

                ' A holder with no language set always gets Italian headings.
                Dizionario =
                    Utility.GetDictionary("it",
                                          Login.RootPath & "\PWNET\Applications\GestioneFattureVendita\Dictionary",
                                          "application")

            End If

            ' NumeroRiga counts the tariffs written so far. When it equals the number of keys, the
            ' current tariff is the last one.
            NumeroRiga = 1

            'iniziallizzo le variabili Dettaglioivafattura con il TotaleTariffaEsclusa e il relativo importo in valuta aziendale
            Dim Dettaglioivafattura As Decimal = TotaleTariffaEsclusa
            ' These two values start as the full amounts to spread and decrease as each tariff
            ' takes its share. What is left is assigned to the last tariff.
            Dim DettaglioivafatturaTotaleImporto As Decimal = TotaleTariffaEsclusaValAziend

            'inizializzo la variabile che conterrà la descrizione
            Dim DescrizioneTariffaDoganale As String = ""

            'scorro le tariffe doganali ove presenti e provo ad aggiornare i campi
            If ImponibileTariffa IsNot Nothing AndAlso ImponibileTariffa IsNot DBNull.Value AndAlso ImponibileTariffa.Count > 0 Then

                ' Each tariff's share of the split expenses, in document currency and in company
                ' currency.
                Dim ImportoIvatoRiga As Decimal = 0.0
                Dim ImportoIvatoRigaValAziend As Decimal = 0.0

                'compongo le descrizioni 
                If Dizionario.ContainsKey("desctariffedoganali") Then
                    ' The heading is taken from the dictionary and shown in upper case.
                    DescrizioneTariffaDoganale &= Dizionario("desctariffedoganali").ToUpper()

                Else
                    ' When the heading is missing from the dictionary, the key name itself is
                    ' written as the heading.
                    DescrizioneTariffaDoganale &= "desctariffedoganali"

                End If

                'compongo il messaggio che identifica la tariffa doganale , l'imponibile in euro e il peso lordo
                For Each riga As String In KeyTariffeDoganali

                    'ripartisco le spese da suddividere sulle tariffe doganali in proporzione all'imponibile
                    If NumeroRiga = KeyTariffeDoganali.Count Then

                        ' The last tariff takes whatever is left, so the shares always add up
                        ' exactly to the split totals despite per-tariff rounding.
                        ImportoIvatoRiga = Math.Round(Dettaglioivafattura, 2, MidpointRounding.AwayFromZero)
                        ImportoIvatoRigaValAziend = Math.Round(DettaglioivafatturaTotaleImporto, 2, MidpointRounding.AwayFromZero)

                    Else

                        'recupero quindi le percentuali da applicare alla riga 
                        If TotaleImportoTariffaUni = 0 Then

                            ' With a zero grand total no proportion can be computed. Every tariff
                            ' except the last gets nothing, and the last gets the whole amount.
                            ImportoIvatoRiga = 0
                            ImportoIvatoRigaValAziend = 0

                        Else

                            ' Share = group taxable / total taxable × amount to split. For
                            ' example, groups of 300 and 700 with 50 to split give the first
                            ' round(0.3 × 50) = 15.00, and the last then takes the remaining
                            ' 35.00.
                            ImportoIvatoRiga = Math.Round((ImponibileTariffa(riga) / TotaleImportoTariffaUni) * TotaleTariffaEsclusa, 2, MidpointRounding.AwayFromZero)
                            ImportoIvatoRigaValAziend = Math.Round((ImponibileTariffaValAziend(riga) / TotaleImportoTariffaUniValAziend) * TotaleTariffaEsclusaValAziend, 2, MidpointRounding.AwayFromZero)

                            'sottraggo da DettaglioivafatturaTotaleImporto l'importo ricavato in modo tale che 
                            'l'ultima tariffa della fattura si becchi l'eventuale resto
                            DettaglioivafatturaTotaleImporto = Math.Round(DettaglioivafatturaTotaleImporto - ImportoIvatoRigaValAziend, 2, MidpointRounding.AwayFromZero)

                        End If

                        ' The document-currency remainder is reduced on every non-last tariff.
                        ' When the grand total is zero the share is 0, so nothing changes.
                        Dettaglioivafattura = Math.Round(Dettaglioivafattura - ImportoIvatoRiga, 2, MidpointRounding.AwayFromZero)

                    End If

                    ' Each tariff starts a new paragraph separated by a blank line.
                    DescrizioneTariffaDoganale &= System.Environment.NewLine & System.Environment.NewLine

                    DescrizioneTariffaDoganale &= riga.ToString().Split(CChar("-"))(0) & " = "

                    ' The amount shown is the company-currency taxable plus its expense share,
                    ' formatted "N" + decimals (for example "N2" gives 1,234.50 in the current
                    ' culture). The "Euro" label is fixed text.
                    DescrizioneTariffaDoganale &=
                        (Decimal.Parse(ImponibileTariffaValAziend(riga)) + ImportoIvatoRigaValAziend).ToString("N" & NumeroDecimaliValori) & " Euro"

                    ' The weight shown comes from the table of line weights without packaging.
                    DescrizioneTariffaDoganale &= "/ " & Decimal.Parse(PesoLordoTariffa(riga)).ToString("N" & NumeroDecimaliValori) & " - Kgs"

                    Descrizione = ""
                    If riga.ToString().Split(CChar("-"))(0).Trim() <> "" Then
                        ' The tariff code's description is looked up in the holder's language, but
                        ' only when the code part of the key is not blank.
                        Descrizione = FunzioniLingue.CalcolaDescrizioneInLingua(DBdataRead, "an_tarifdogana", riga.ToString().Split(CChar("-"))(0), AnagraficaElementi.Lingua, True)

                    End If

                    ' The description is appended only when it differs from the bare code, so a
                    ' lookup that simply echoes the code adds nothing.
                    If Descrizione.ToString().Trim() <> riga.ToString().Split(CChar("-"))(0) Then
                        DescrizioneTariffaDoganale &= "   " & Descrizione
                    End If

                    'compongo la query che mi va a inserire la Tariffa doganale nella testata
                    Nota1 = "INSERT INTO dt_fatpro_tarif (INUSE,USERINUSE,PRGINUSE,PWDATA,PWUTENTE,PWPROGRAMMA,DITTA,STATO,CHIAVE,CHIAVEFATTURA,CODICETARIFFA,MADEIN,QTA,PESONETTO,PESOLORDO,VALOREMERC,VALOREAGG,VATOT,VALUTA,CAMBIO,VALOREMERCVA,VALOREAGGVA,VATOTVA)"
                    ' The audit fields are filled with the current timestamp, user, application
                    ' and company. Text values go through ValidateString before being concatenated
                    ' into the SQL.
                    Nota1 &= " VALUES(0,'','',CURRENT_TIMESTAMP,'" & Utility.ValidateString(Login.Utente, TelnoVan.TelnoVan.MatchType.SqlString) & "','" & Utility.ValidateString(Login.ApplicazioneDelTab, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
                    Nota1 &= "'" & Utility.ValidateString(Login.Azienda, TelnoVan.TelnoVan.MatchType.SqlString) & "','',"
                    ' The new key is computed inside the statement as the highest existing key
                    ' plus one, or 1 when the table is empty.
                    Nota1 &= "(SELECT COALESCE(MAX(CHIAVE)+1,1) FROM dt_fatpro_tarif AS NEWK),"
                    Nota1 &= ChiaveFattura & ","
                    Nota1 &= "'" & Utility.ValidateString(riga.ToString().Split(CChar("-"))(0), TelnoVan.TelnoVan.MatchType.SqlString) & "',"
                    Nota1 &= "'" & Utility.ValidateString(riga.ToString().Split(CChar("-"))(1), TelnoVan.TelnoVan.MatchType.SqlString) & "',"
                    ' Numbers are rounded to 6 decimals. Commas are replaced with dots so that
                    ' cultures using a comma as decimal separator still produce valid SQL
                    ' literals.
                    Nota1 &= Math.Round(QuantitaTariffa(riga), 6).ToString.Replace(",", ".") & ","
                    ' PESONETTO is filled from the table of line weights only. PESOLORDO, on the
                    ' next line, is filled from the table that includes packaging.
                    Nota1 &= Math.Round(PesoLordoTariffa(riga), 6).ToString.Replace(",", ".") & ","
                    Nota1 &= Math.Round(HashPesoNettoTariffa(riga), 6).ToString.Replace(",", ".") & ","
                    ' VALOREMERC is the group taxable, VALOREAGG the expense share, and VATOT
                    ' their sum, all in document currency. The three "VA" columns repeat the same
                    ' figures in company currency.
                    Nota1 &= Math.Round(ImponibileTariffa(riga), 6).ToString.Replace(",", ".") & ","
                    Nota1 &= Math.Round(ImportoIvatoRiga, 6).ToString.Replace(",", ".") & ","
                    Nota1 &= Math.Round(ImponibileTariffa(riga) + ImportoIvatoRiga, 6).ToString.Replace(",", ".") & ","
                    Nota1 &= "'" & Utility.ValidateString(TestataFatturaProforma.Valuta, TelnoVan.TelnoVan.MatchType.SqlString) & "',"
                    ' The header exchange rate is stored with each tariff row.
                    Nota1 &= Math.Round(TestataFatturaProforma.Cambio, 6).ToString.Replace(",", ".") & ","
                    Nota1 &= Math.Round(ImponibileTariffaValAziend(riga), 6).ToString.Replace(",", ".") & ","
                    Nota1 &= Math.Round(ImportoIvatoRigaValAziend, 6).ToString.Replace(",", ".") & ","
                    Nota1 &= Math.Round(ImponibileTariffaValAziend(riga) + ImportoIvatoRigaValAziend, 6).ToString.Replace(",", ".") & ")"

                    scmd = New OdbcCommand(Nota1, DBdata, DBdataTran)
                    ' Exactly one row must be inserted for each tariff. Any other count aborts,
                    ' and the key is included in the error code.
                    If scmd.ExecuteNonQuery() <> 1 Then
                        Throw New Exception("er_InserisciTariffaDoganaleFattura" & "_" & riga)
                    End If

                    ' Advancing the counter is what lets the next check recognise the last tariff.
                    NumeroRiga += 1

                Next

                'se il peso lordo è valorizzato, aggiungo alla descrizione il dato 
                If TestataFatturaProforma.PesoLordo > 0 Then

                    ' The header gross-weight total is appended only when it is positive, after a
                    ' blank line.
                    DescrizioneTariffaDoganale &= System.Environment.NewLine & System.Environment.NewLine

                    If Dizionario.ContainsKey("totpesolordo") Then
                        DescrizioneTariffaDoganale &= Dizionario("totpesolordo").ToUpper()

                    Else
                        DescrizioneTariffaDoganale &= "totpesolordo"

                    End If

                    DescrizioneTariffaDoganale &= " : " & TestataFatturaProforma.PesoLordo.ToString("N" & NumeroDecimaliValori)

                End If

                ' The net-weight total follows on the next line when a gross total was written.
                ' Otherwise it follows after a blank line.
                If TestataFatturaProforma.PesoNetto > 0 Then

                    If TestataFatturaProforma.PesoLordo > 0 Then
                        DescrizioneTariffaDoganale &= System.Environment.NewLine

                    Else

                        DescrizioneTariffaDoganale &= System.Environment.NewLine & System.Environment.NewLine

                    End If

                    If Dizionario.ContainsKey("totpesonetto") Then
                        DescrizioneTariffaDoganale &= Dizionario("totpesonetto").ToUpper()

                    Else
                        DescrizioneTariffaDoganale &= "totpesonetto"

                    End If

                    DescrizioneTariffaDoganale &= " : " & TestataFatturaProforma.PesoNetto.ToString("N" & NumeroDecimaliValori)

                End If


            End If

            'leggo il valore del parametro aziendale che abilita la nota delle tariffe doganali
            If ParametriAziendali.ContainsKey("OPZTARIFFEDOGANALIPRO") Then
                ' Boolean.Parse accepts only "True" or "False", in any case. Any other non-blank
                ' value throws, and the function returns False. A blank value leaves the option at
                ' its default, False.
                If ParametriAziendali("OPZTARIFFEDOGANALIPRO").ToString().Trim() <> "" Then
                    OpzioneValAziendPro = Boolean.Parse(ParametriAziendali("OPZTARIFFEDOGANALIPRO"))
                End If
            Else
                OpzioneValAziendPro = False
            End If

            'recupero l'eventuale nota di tariffa doganale calcolata in precedenza e la rivedo nel testo e la modifico
            If OpzioneValAziendPro Then

                'passo a ricercare l'eventuale nota calcolata in precedenza
                NotePiede = RecuperaNoteTestataFatturaProforma(DBdata, DBdataTran, TestataFatturaProforma.Chiave, _
                                                        FunzioniCommenti.ModalitaRestituzioneNota.Html, FunzioniCommenti.NoteDaRecuperare.Tutte)

                ' This flag becomes True when a user-edited tariff note is found. That note is
                ' then kept and no new note is written.
                RicercaNotaTariffa = False

                If NotePiede IsNot Nothing AndAlso NotePiede.Count > 0 Then

                    ' Only notes of the customs-tariff type are examined. Notes written by the
                    ' program's own user marker are deleted so they can be regenerated.
                    For Each NotaFattura As FunzioniCommenti.Nota In NotePiede

                        'se la nota in ciclo è del tipo corretto
                        If NotaFattura.CampiCodice("TIPONOTA") = FunzioniCommenti.TipoNota.TariffaDoganale Then

                            'se la nota l'ho introdotta con il programma (Utente=PEGASO) la 
                            'elimino per poi andarne a creare una nuova
                            If NotaFattura.PWUtente = "PEGASO" Then

                                'cancello la nota esistente
                                If EliminaNotaTestataFatturaProforma(DBdata, DBdataTran, NotaFattura.Chiave, False) = False Then
                                    ' Failing to delete an old generated note aborts the
                                    ' recalculation, so no duplicate note is created.
                                    Throw New Exception("er_EliminaNotaTestataFatturaProforma" & "_" & NotaFattura.Chiave)
                                End If

                            Else
                                'è stata inserita o modificata dall'utente, in tal caso non la modifico 
                                RicercaNotaTariffa = True
                                ' The scan stops at the first user-edited note. Generated notes
                                ' met before it have already been deleted, and those after it are
                                ' left untouched.
                                Exit For
                            End If

                        End If

                    Next

                End If

                ' A new note is written only when no user-edited tariff note exists.
                If RicercaNotaTariffa = False Then

                    ' The description is empty when no tariff groups were found. In that case no
                    ' note is added, and any old generated notes have already been removed.
                    If DescrizioneTariffaDoganale.ToString().Trim() <> "" Then

                        ' The note is placed at the bottom ("FONDO"), typed as a customs-tariff
                        ' note, and stamped with the same user marker. The scan above uses that
                        ' marker to recognise it next time.
                        If InserisciNotaTestataFatturaProforma(DBdata, DBdataTran, TestataFatturaProforma.Chiave, DescrizioneTariffaDoganale, _
                                                               "FONDO", True, "", 0, _
                                                               FunzioniCommenti.TipoNota.TariffaDoganale, "PEGASO") = False Then
                            Throw New Exception("er_InserisciNotaTestataFatturaProforma" & "_" & TestataFatturaProforma.Chiave)
                        End If

                    End If

                End If

            End If

            'torno il valore di ok
            Return True

        Catch ex As Exception
            ' The exception is logged under the current user. The caller only sees False and must
            ' decide what to do with the open transaction.
            Utility.LogRecord(ex, Login.Utente)

            'torno il valore di errore
            Return False

        End Try

    End Function


#End Region

#End Region

End Class
