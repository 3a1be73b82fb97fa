' Declares the structures and enumerations that the rest of FunzioniAnagrafiche uses for lookup
' records such as shipping costs, departments, units of measure, job types, customs tariffs,
' withholding taxes, expense items and technical specifications. The structures only hold public
' fields and have no logic; other code fills them and reads them. Many enumerations give several
' names to one number, so any alias compares equal to the value it shares. Members without an
' explicit value are numbered from 0 in the order they are declared, so inserting or reordering
' them changes the numbers they stand for.
Imports System.Data.Common
Imports TelnoVan
Imports Siberix.Report


Partial Public Class FunzioniAnagrafiche
#Region "Tipi anagrafici"

    ''' <summary>
    ''' A new instance starts with RecordAttivo False, the keys and amounts at 0 and the strings at
    ''' Nothing, because structure fields take their type defaults.
    ''' </summary>
    Public Structure SpesaSpedizione
        Public RecordAttivo As Boolean
        Public Chiave As Integer
        Public ChiavePadre As Integer
        Public Nazione As String
        Public CategoriaAppartenenza As String
        Public Cliente As String
        Public ClienteSpedizione As String
        Public CausaleVendita As String
        Public ModPag As String
        Public ModConsegna As String
        Public ValoreOrdine As Decimal
        Public ValSpeseFisso As Decimal
        Public ValSpesePerc As Decimal
        Public VoceSpesa As String
        Public EscLivSup As Boolean
        Public ProporzionaValoreSuFatt As Boolean
    End Structure

    ''' <summary>
    ''' If Tipo is never assigned it stays 0, which is TipoReparto.Nessuno.
    ''' </summary>
    Public Structure RepartoProduzione
        Public Stato As String
        Public Codice As String
        Public Descrizione As String
        Public CostoOrarioManodopera As Decimal
        Public Tipo As TipoReparto
        Public DipendentiSempreCoinvolti As String
    End Structure

    Public Structure UnitaMisura
        Public Stato As String
        Public Codice As String
        Public Descrizione As String
        Public DecimaliArrotondamento As Integer
        Public CodiceEdi As String
    End Structure

    ''' <summary>
    ''' The Serializable attribute lets the runtime serialize every field of a TipoCommessa value,
    ''' including the GeneraImpegni enum.
    ''' </summary>
    <Serializable()>
    Public Structure TipoCommessa
        Public Codice As String
        Public Descrizione As String
        Public Progettazione As Boolean
        Public Montaggio As Boolean
        Public Stoccaggio As Boolean
        Public GeneraImpegni As GeneraImpegniCommessa
    End Structure



    ''' <summary>
    ''' StatoOper defaults to 0, which is Fermo (alias Disponibile), not Unavailable (-1), so an
    ''' unknown state has to be assigned explicitly.
    ''' </summary>
    Public Structure StatoImpianto
        Public Codice As String
        Public StatoOper As StatoOperativo
        Public StatoDisp As String
        Public ModOper As ModalitaOperativa
        Public LastModOper As ModalitaOperativa
    End Structure

    Public Structure TariffaDoganale
        Public Codice As String
        Public Descrizione As String
        Public CodUMSuppl As String
        Public ObbligoUmSupp As Boolean
        Public ObbligoPeso As Boolean
        Public Dazio As Decimal
        Public CBAM As Boolean
    End Structure

    Public Structure RitenutaAcconto
        Public Codice As String
        Public Descrizione As String
        Public Percentuale As Decimal
        Public PercentualeImponibile As Decimal
        Public ContoCOGE As String
        Public CausalePag As String
    End Structure

    Public Structure VoceDiSpesa
        Public Codice As String
        Public Descrizione As String
        Public CentrodiCosto As String
        Public ContoStandardVendite As String
        Public ContoStandardAcquisti As String
        Public ConsideraInStat As String
        Public ClasseMerceologica As String
        Public appScontoPag As Boolean
        Public AssoggettamentoIvaAcquisti As String
        Public AssoggettamentoIvaVendita As String
        Public VoceDiCosto As String
        Public Famiglia As String
        Public SuddividiTarifDogana As Boolean
        Public TipoCessione As String
        Public VoceDiRicavo As String
        Public TipoCessioneEDI As String
        Public ConsideraInStatAppr As String
        Public ConsideraInCalcProvv As String
        Public TipoRicavo As TipoRicavoSpesa
    End Structure


#End Region

#Region "Funzioni Specifiche Tecniche"
    Public Structure SpecificaTecnica
        Public Codice As String
        Public Descrizione As String
        Public DescrizioneLunga As String
        Public Tipo As TipoSpecificaTecnica
        Public TipoConfronto As TipoConfronto
        Public Um As String
        Public ValoriPredefiniti As String
        Public Decimali As Integer
        Public DataBase As String
        Public Tabella As String
        Public ColonnaCodice As String
        Public ColonnaDescrizione As String
        Public CondizioneTabella As String
        Public UtilizzaComeFiltro As Boolean
        Public VisualizzaWeb As Boolean
        Public AliasCodice As String
        Public TipoTolleranza As FunzioniOrdiniProduzione.TipoTolleranza
        Public Tolleranza As Decimal
        ''' <summary>
        ''' If this is left unassigned it holds 0, which is TipoDatoEreditato.Numerico (alias
        ''' Decimale), not Nessuno (-1).
        ''' </summary>
        Public TipoDatoEreditato As TipoDatoEreditato
        Public CondizioneEreditato As String
        Public Obbligatorio As Boolean
    End Structure

    ''' <summary>
    ''' Values are implicit: tempoEffettivo 0, costoFisso 1, tempoCiclo 2.
    ''' </summary>
    Public Enum tipoValCostoProd
        tempoEffettivo
        costoFisso
        tempoCiclo
    End Enum

    Public Enum VersoRicalcolo
        Incrementa
        Decrementa
    End Enum

#End Region

#Region "Struttura TabellaGenerica"

    Public Structure TabellaGenerica
        Public Codice As String
        Public Database As String
        Public UsaLingue As Boolean
        Public UsaDitta As Boolean
        Public UsaCodiceDescrizione As Boolean
        Public LunghezzaCampoCodice As Integer
        ''' <summary>
        ''' ArrayList is a reference type, so copying a TabellaGenerica copies only the reference,
        ''' and both copies then share one list of extra fields.
        ''' </summary>
        Public CampiAggiuntivi As ArrayList
        Public UsaDescAvanzata As Boolean
    End Structure

#End Region

    ''' <summary>
    ''' Values are implicit from 0, so Standard is 0 and RiapriOrdiniProduzione is 7.
    ''' </summary>
    Public Enum TipoVersamento
        Standard
        QtaEffettiva
        GestionVarianti
        GestionVariantiSoloScarto
        QtaEffettivaVarianti
        QtaEffettivaVariantiSoloScarto
        VarianteConsultivoOre
        RiapriOrdiniProduzione
    End Enum
#Region "Dichiarazioni \ proprietà tipi di causali"

    ''' <summary>
    ''' The first names are the basic categories 0 to 2, and the members after them are aliases that
    ''' borrow numbers from the other enums.
    ''' </summary>
    Public Enum TipoCausale
        Nessuno = 0
        Acquisto = 1
        Vendita = 2
        DDTForn = Acquisto
        ''' <summary>
        ''' These aliases take the numbers of TipoCausaleAcquisto members, not of Acquisto:
        ''' Acquisto_PreBolla is 12, RESO_SEMPLICE 3 and Acquisto_di_servizio 9. TipoCausale can
        ''' therefore hold values outside 0 to 2.
        ''' </summary>
        CausaleFattureVendita = Vendita : CausaleVendita = Vendita : Standard = Nessuno : Acquisto_PreBolla = TipoCausaleAcquisto.Prebolla : Acquisto_di_servizio = TipoCausaleAcquisto.FornitoreServizi : RESO_SEMPLICE = TipoCausaleAcquisto.RicezioneResoCliente : ACQUISTO_DI_TRASFERIMENTO = TipoCausaleAcquisto.AcquistoDiTrasferimento : Reso_DI_TRASFERIMENTO = TipoCausaleAcquisto.ResoDiTrasferimento : Resi_Straordinari = TipoCausaleAcquisto.ResiStraordinari
        CLIENTE = Vendita : Fattura = Vendita : Fattura_Vendita = Vendita : NotaCreditoVendita = Vendita
    End Enum

    ''' <summary>
    ''' Values are implicit: FattAcquisto is 0 and DifferenzeCambi is 11. FatturaAcquisto is a
    ''' second name for 0.
    ''' </summary>
    Public Enum TipoCausaleContabile
        FattAcquisto
        FattVendita
        GenericoNoIVA
        Incasso
        Pagamento
        SoloIva
        Apertura
        Chiusura
        AperturaClieForn
        ChiusuraClieForn
        Frazionate
        DifferenzeCambi
        FatturaAcquisto = FattAcquisto
    End Enum

    Public Enum TipoCausaleAcquisto
        ''' <summary>
        ''' Setting Nessuno to -1 leaves 0 for RicezioneDaFornitore, which is also the default of an
        ''' unassigned field of this type.
        ''' </summary>
        Nessuno = -1
        RicezioneDaFornitore = 0
        ProgrammaAcquisti = 1
        RicezioneMerceGratuita = 2
        RicezioneResoCliente = 3
        RicezioneResoFornitore = 4
        RicezioneDaCliente = 5
        RicezioneResoForFatt = 6
        NotaCreditoFornitore = 7
        NotaDebitoFornitore = 8
        FornitoreServizi = 9
        NotaCredFornitoreServizi = 10
        ResoContoVisione = 11
        Prebolla = 12
        AcquistoDiTrasferimento = 13 : ResoDiTrasferimento = 14 : ResiStraordinari = 15 : Finanziaria = 16 : AccreditoSuSospeso = 17
        ''' <summary>
        ''' These aliases reuse existing numbers: CARICOVERIFICATODITERZI is 3, CARICO_DI_PRODUZIONE
        ''' is 4 and CARICO_DI_PRODUZIONE_LOTTO is 6.
        ''' </summary>
        CARICOVERIFICATODITERZI = RicezioneResoCliente : CARICO_DI_PRODUZIONE = RicezioneResoFornitore : CARICO_DI_PRODUZIONE_LOTTO = RicezioneResoForFatt
    End Enum

    Public Enum TipoCausaleVendita
        Nessuno = -1
        Vendita = 0
        NotaAccredito = 1
        ProgrammaVendite = 2
        Omaggio = 3
        Trasporto = 4
        Reso = 5
        Acconto = 6
        NotaDebito = 7
        FattIntegrativa = 8
        RicevutaFiscale = 9
        AutoFattura = 10
        ''' <summary>
        ''' Every name on this line equals NotaAccredito (1), so a check against any one of them
        ''' matches all of the others.
        ''' </summary>
        Nota = NotaAccredito : NotaCredito = NotaAccredito : NotaDiCredito = NotaAccredito : Note_Credito = NotaAccredito : NotaCreditoClienti = NotaAccredito : Accredito = NotaAccredito
        ''' <summary>
        ''' FatturaAcconto and OrdineAcconto are both 6 and ResoVendita is 5. The invoice names map
        ''' to Vendita (0).
        ''' </summary>
        Fattura = Vendita : Fatture = Vendita : FatturaAlCliente = Vendita : FatturaDifferita = Vendita : FatturaAcconto = Acconto : OrdineAcconto = Acconto : ResoVendita = Reso
        ''' <summary>
        ''' Most names here point at existing members, but FatturaItaliaOnCloud (11) and SoloMerce
        ''' (12) add new numbers beyond AutoFattura (10).
        ''' </summary>
        Avere = NotaAccredito : NotaCreditoSenzaFattura = NotaAccredito : FatturaAccreditoOmaggio = Omaggio : Utente_SottosCorrentePassivo = AutoFattura : CorrispettiviConFattura = RicevutaFiscale : CorrispettiviSenzaFattura = RicevutaFiscale : FatturaItaliaOnCloud = 11 : SoloMerce = 12
        ''' <summary>
        ''' TuttiTipi equals Vendita (0), so a stored 0 reads as either name, and com_quotaz is 2,
        ''' the same as ProgrammaVendite.
        ''' </summary>
        AccreditoFornituraAutomatica = NotaAccredito : cassa = NotaAccredito : TuttiTipi = Vendita : com_quotaz = ProgrammaVendite
    End Enum

    Public Structure TipoDocTrasm
        Public Codice As String
        Public Descrizione As String
        ''' <summary>
        ''' The field shares its name with its type FlussoDocTrasm, which Visual Basic resolves by
        ''' context.
        ''' </summary>
        Public FlussoDocTrasm As FlussoDocTrasm
    End Structure


#End Region


#Region "Enums"
    ''' <summary>
    ''' Nessuno is -1, so an unassigned field of this type holds Positivo (0).
    ''' </summary>
    Public Enum SegnoCausale
        Nessuno = -1
        Positivo = 0
        Negativo = 1
    End Enum

    Public Enum TipoContatore
        Manuale = 0
        Automatico = 1
    End Enum

    ''' <summary>
    ''' This is a three-state flag: -1 means not set, and 0 and 1 are an explicit No and Si.
    ''' </summary>
    Public Enum UtilizzaCespite
        NonImpostato = -1
        No = 0
        Si = 1
    End Enum

    Public Enum TipoFlussoEDI
        NonImpostata = 0
        Axa = 1
        Metel = 2
        EanCom = 3
        LeroyMerlin = 4
        Amazon = 5
    End Enum


    Public Enum TipoCodiceProdotto
        NonImpostato = 0
        CodiceProdotto = 1
        CodiceEAN = 2
    End Enum


    Public Enum TipoDatoEreditato
        Nessuno = -1
        Numerico = 0
        Alfanumerico = 1
        Tabellato = 2
        ''' <summary>
        ''' Decimale is an alias of Numerico (0) and adds no new value.
        ''' </summary>
        Decimale = Numerico
    End Enum


    Public Enum TipoImpiantoProduzione
        Interno = 0
        Esterno = 1
    End Enum

    Public Enum TipoPausaProduzione
        Ordinaria = 0
        Straordinaria = 1
    End Enum

    Public Enum TipoReparto
        Nessuno = 0
        Progettazione = 1
        Lavorazione = 2
        Montaggio = 3
        PreventivazioneProdotto = 4
    End Enum


    Public Enum TipoConfronto
        Uguale = 0
        Minore = 1
        Maggiore = 2
        CompresoTra = 3
        ''' <summary>
        ''' Intervallo is another name for CompresoTra (3), the range comparison.
        ''' </summary>
        Intervallo = CompresoTra
    End Enum


    Public Enum TipoLinea
        ProduzioneInterna = 0
        ProduzioneEsterna = 1
        Acquisto = 2
    End Enum


    Public Enum StatoOperativo
        Unavailable = -1
        Fermo = 0
        Elaborazione = 1
        InAllarme = 2
        Stoppato = 3
        Pausa = 4
        ''' <summary>
        ''' NonDefinito is the same as Unavailable (-1), and Disponibile is the same as Fermo (0).
        ''' </summary>
        NonDefinito = Unavailable
        Disponibile = Fermo
    End Enum


    Public Enum StatoProduzione
        InAttesa = 0
        InProduzione = 1
        Terminato = 2
        ''' <summary>
        ''' Each alias maps onto one of the three base states: the waiting names are 0, the running
        ''' names 1 and the finished names 2.
        ''' </summary>
        Inserito = 0 : DaProdurre = 0 : DaProcessare = 0 : NonAttivo = 0 : Aperto = 1 : Avviato = 1 : Eseguito = 1
        Chiuso = 2 : Completato = 2 : Produzione_terminata = 2
    End Enum

    Public Enum TipoOperazione
        Standard = 0
        Rilavorazione = 1
        Smontaggio = 2
        LavorazioneCommessa = 3
        ''' <summary>
        ''' Nessuna is the same as Standard (0), and OrdiniDifettati is the same as Rilavorazione
        ''' (1).
        ''' </summary>
        Nessuna = Standard
        OrdiniDifettati = Rilavorazione
    End Enum

    Public Enum TipoSpecificaTecnica
        Descrittivo = 0
        Booleano = 1
        SelezioneMultipla = 2
        Numerico = 3
        Tabellato = 4
        Calcolato = 5
        Forzato = 6
        Ereditato = 7
        ''' <summary>
        ''' TestoLibero, Logico and the other names point at base members, while CicloLavorativo
        ''' (8), MacchinaAusiliaria (9) and TestoValoriPredefiniti (10) add new numbers.
        ''' </summary>
        TestoLibero = Descrittivo : Logico = Booleano : SiNo = Booleano : ValorePredefinito = SelezioneMultipla : ValoriPredefiniti = SelezioneMultipla : ValoreNumerico = Numerico : CicloLavorativo = 8 : MacchinaAusiliaria = 9 : TestoValoriPredefiniti = 10
        ''' <summary>
        ''' The square brackets let the Visual Basic keyword Boolean be used as a member name. It
        ''' equals Booleano (1).
        ''' </summary>
        [Boolean] = Booleano
        Booleana = Booleano : Numerica = Numerico : NumeroIntervallo = Numerico : ValoreUnico = Numerico : Testo = Descrittivo : TestualeLibero = Descrittivo : ValoreStringa = Descrittivo
        ListaPredefinita = SelezioneMultipla : MultiValoreTestuale = SelezioneMultipla : TabellaTecnica = Tabellato : ClassiDato = Tabellato
        ''' <summary>
        ''' NumeroIntero through Documento add the numbers 11 to 15. Allegato is Documento (15), and
        ''' the bracketed [Select] is Tabellato (4).
        ''' </summary>
        NumeroIntero = 11 : NumeroDecimale = 12 : IntervalloOrdinato = 13 : ListaValori = 14 : Documento = 15 : Allegato = Documento : [Select] = Tabellato
    End Enum


    Public Enum TipoComponenteGruppoImballi
        NonGestito = 0
        Esterno = 1
        Interno = 2
        Nessuna = NonGestito : Imballo = Esterno : L1 = Esterno : L2 = Interno
        NonEspresso = NonGestito : NonImpostato = NonGestito : Espresso = Esterno : Esatto = Esterno : Incluso = Interno : ImballoSecondario = Esterno : ContenutoImballoPrincipale = Interno
        ''' <summary>
        ''' Through the alias chain ImballoSecondario to Esterno, tci_ImballoSecondario is 1.
        ''' </summary>
        tci_ImballoSecondario = ImballoSecondario
    End Enum

    Public Enum TipoTask
        ''' <summary>
        ''' [Error] and [Nothing] are bracketed because both are Visual Basic keywords. They hold -1
        ''' and 0, and 0 is also the default of an unassigned field.
        ''' </summary>
        [Error] = -1
        [Nothing] = 0
        Lomb_TCPRobot = 1
        Cyvinor_Carriponte = 2
        Fanuc_CNC = 3
        Risatti_Collaudo = 4
        Cemb_Bilanciatrice = 5
        Rexroth_Avvitatore = 6
        Risatti_MotorTester = 7
        Risatti_EOLCheck = 8
        Stagna = 9
    End Enum
    ''' <summary>
    ''' Nessuno (0) is the default, so a VoceDiSpesa whose TipoRicavo is never set counts as no
    ''' revenue type.
    ''' </summary>
    Public Enum TipoRicavoSpesa
        Nessuno = 0
        Trasporti = 1
        Servizi = 2
        Agg1 = 3
        Agg2 = 4
        Agg3 = 5
    End Enum
#End Region

End Class
