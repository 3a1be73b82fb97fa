' Holds the structures and enums that carry an element's master data (main record, contacts,
' addresses, exemptions, financial and flow parameters, blocks, carrier rules), plus three pairs
' of functions that cancel, restore or delete time-slot rows in an_enti_fasceora. In each pair,
' the overload without a connection opens one on Login.DBAziendaString and begins a transaction.
' It hands both to the overload that takes them, commits only when that returns True, and closes
' the connection in its Finally. The inner overloads select rows by company, billing customer,
' shipping customer and address code. Cancel and restore only rewrite STATO and the audit columns,
' while delete removes the rows. Failures are logged through Utility.LogRecord and reported as
' False.
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniElementi

#Region " Strutture"

	''' <summary>
	''' Main record of an element. As a structure it is copied on assignment, but its ArrayList
	''' fields are references, so a copy shares the same Contatti, Indirizzi,
	''' DichiarazioniEsenzione2 and EsenzioniCONAI lists with the original. Those fields stay
	''' Nothing until a list is assigned.
	''' </summary>
	Public Structure AnagraficaElementi
		''' <summary>
		''' Most structures here open with Inuse, UserInuse and PrgInuse followed by PWData,
		''' PWUtente and PWProgramma. The PW names match the audit columns that the time-slot
		''' updates below fill with the user, CURRENT_TIMESTAMP and the program.
		''' </summary>
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Codice As String
		Dim Tipo As String
		Dim AliasCodice As String
		Dim Legame As String
		Dim RagioneSociale As String
		Dim PartitaIVA As String
		Dim CodiceFiscale As String
		Dim Persona As String
		Dim Lingua As String
		Dim Valuta As String
		Dim CategoriaAppartenenza As String
		Dim BarCode As String
		Dim Nazione As Integer
		Dim Zona As String
		Dim ClienteFatturazione As String
		Dim Capozona As String
		Dim Agente As String
		Dim Associazione As String
		Dim Consorzio As String
		Dim Negozio As String
		Dim AreaManager As String
		Dim Sigla As String
		Dim Contatti As ArrayList
		Dim Indirizzi As ArrayList
		''' <summary>
		''' Nested structures are held by value, so AttributiFinanziari, ParametriFlussi and
		''' RappresentanteFiscale always exist with default field values even when nothing was
		''' loaded into them.
		''' </summary>
		Dim AttributiFinanziari As ParametriFinanziari
		Dim ParametriFlussi As ParametriFlussi
		Dim DichiarazioniEsenzione2 As ArrayList
		Dim RappresentanteFiscale As RappresentanteFiscale
		Dim EsenzioniCONAI As ArrayList
		Dim ClasseISIC As String
		Dim Fascia As String
		Dim PWInUser As String
		Dim PWInDate As Date
	End Structure

	''' <summary>
	''' Contact record; the fax generator reads its Fax and Descrizione fields to address each fax
	''' and skips contacts whose Fax is empty.
	''' </summary>
	Public Structure AnagraficaContatti
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Codice As String
		Dim Elemento As String
		Dim TipoElemento As String
		Dim Descrizione As String
		Dim Sesso As String
		''' <summary>
		''' The birth date is an Integer, not a Date, so it cannot be compared directly with the
		''' Date audit fields.
		''' </summary>
		Dim DataNascita As Integer
		Dim LocNascita As String
		Dim ProvNascita As String
		Dim NazNascita As String
		Dim Telefono As String
		Dim Fax As String
		Dim Email As String
		Dim Ruolo As String
		Dim Ufficio As String
		Dim Cellulare As String
		Dim Immagine As Integer
		Dim Predefinito As String
		Dim DimensioniMassimeMail As Integer
		Dim DocumentiAssegnati As String
		Dim PWInDate As Date
		Dim PWInUser As String
	End Structure

	Public Structure AnagraficaIndirizzo
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Codice As Integer
		Dim Descrizione As String
		Dim Localita As String
		Dim CAP As String
		Dim Via As String
		Dim Civico As String
		Dim Nazione As Integer
		Dim Telefono As String
		Dim Fax As String
		Dim Cellulare As String
		Dim Elemento As String
		Dim Provincia As String
		Dim SitoWeb As String
		Dim EMail As String
		Dim Predefinito As String
		Dim Nota As String
		Dim CodAS400 As String
		Dim CodiceNegozio As String
		Dim CodiceGLN As String
		Dim PersonaRiferimento As String
		''' <summary>
		''' Left unset, this reads as PrenotazioneSpedizione.Nessuna (0).
		''' </summary>
		Dim PrenotazioneSpedizione As PrenotazioneSpedizione
		Dim DettagliRitiro As String
		Dim PWInDate As Date
		Dim PWInUser As String
	End Structure

	Public Structure DichiarazioneEsenzione
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Codice As Integer
		Dim DataInizio As Integer
		Dim DataFine As Integer
		Dim Intestatario As String
		Dim TipoIntestatario As String
		Dim Protocollo As String
		Dim RilasciatoDa As String
		Dim AssoggettamentoFiscale As String
		Dim NumeroEsenzione As String
		Dim Nota As String
		Dim ValorePlafond As Decimal
		Dim ValoreUtilizzato As Decimal
		Dim DataRilascio As Integer
	End Structure

	Public Structure DatiHr
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Ditta As String
		Dim Elemento As String
		Dim Cittadinanza As String
		Dim Patente As String
		Dim Automunito As Boolean
		Dim Lingue As String
		Dim TitoloStudio As String
		Dim StudiEffettuati As String
		Dim EsperienzeLavorative As String
		Dim CapacitaRelazionali As String
		Dim CapacitaOrganizzative As String
		Dim CapacitaLavorative As String
		Dim Hobby As String
		Dim ValPer As Integer
		Dim ValTec As Integer
		Dim ValCom As Integer
		Dim Opinioni As String
	End Structure

	Public Structure StoricoCliente
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Chiave As Integer
		Dim Data As Integer
		Dim DataCompetenza As Integer
		Dim Utente As String
		Dim Origine As String
		Dim Nuovo As String
		Dim Ultimo As String
		Dim FattOrigine As String
		Dim FattNuovo As String
		Dim FattUltimo As String
	End Structure

	Public Structure RegolaProspetto
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Chiave As String
		Dim CodiceElemento As String
		''' <summary>
		''' All three enums used here start at 0, so an unset rule reads as TotaleInOrdine, Minore
		''' and NonSpedire.
		''' </summary>
		Dim TipoControllo As TipoControllo
		Dim TipoConfronto As TipoConfronto
		Dim ValoreConfronto As Decimal
		Dim DataConsegna As Integer
		Dim Comportamento As Comportamento
		Dim Nota As String
		Dim Attiva As Boolean
	End Structure

	Public Structure RegoleInvioDoc
		Dim CodiceElemento As String
		Dim CodiceElementoRegole As String
		Dim InoltroIntestatario As String
		Dim ClienteFatturazione As String
		Dim InoltroClienteFatturazione As String
		Dim Capozona As String
		Dim InoltroCapozona As String
		Dim Agente As String
		Dim InoltroAgente As String
		Dim Associazione As String
		Dim InoltroAssociazione As String
		Dim Consorzio As String
		Dim InoltroConsorzio As String
		Dim Negozio As String
		Dim InoltroNegozio As String
		Dim InoltroDefaultLivelliInf As String
	End Structure

	Public Structure RegoleImportazioneDoc
		Dim CodiceElemento As String
		Dim ImportaDocumenti As Boolean
		Dim DocumentiEsclusiImportazioni As String
	End Structure

	''' <summary>
	''' Its first three fields carry the same kinds of values the cancel, restore and delete
	''' functions below take as parameters and filter on (CLIEFATT, CLIESPED, CODICEINDI), with one
	''' string per weekday.
	''' </summary>
	Public Structure FasciaOraria
		Dim CodClieFatt As String
		Dim CodClieSped As String
		Dim CodIndirizzo As Integer
		Dim Lunedi As String
		Dim Martedi As String
		Dim Mercoledi As String
		Dim Giovedi As String
		Dim Venerdi As String
		Dim Sabato As String
		Dim Domenica As String
	End Structure

	Public Structure BloccoMovimento
		Dim TipoBlocco As TipoBloccoMov
		Dim OrigineBlocco As OrigineBlocco
		''' <summary>
		''' Sets both members; the implicit parameterless constructor of a structure stays available
		''' and leaves both at their 0 value.
		''' </summary>
		Public Sub New(TipoBlocco As TipoBloccoMov, OrigineBlocco As OrigineBlocco)
			Me.TipoBlocco = TipoBlocco
			Me.OrigineBlocco = OrigineBlocco
		End Sub
	End Structure

	Public Structure ParametriFlussi
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Codice As Integer
		Dim Elemento As String
		Dim CodEdi As String
		Dim CodNad As String
		Dim Cooccl As Boolean
		Dim Coocclas As Boolean
		Dim DDTVen As Boolean
		Dim FtVen As Boolean
		Dim Nccl As Boolean
		Dim DDTTra As Boolean
		Dim TipoFlusso As String
		Dim UtilizzaFattElettronica As Boolean
	End Structure

	Public Structure RappresentanteFiscale
		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Chiave As Integer
		Dim Elemento As String
		Dim TipoElemento As String
		Dim Denominazione As String
		Dim Nazione As Integer
		Dim PartitaIva As String
		Dim CodiceFiscale As String
		Dim Persona As String
		Dim Nome As String
		Dim Cognome As String
		Dim Titolo As String
		Dim CodEori As String
	End Structure

	Public Structure ConfigurazioneParametroAggiuntivoElementi
		Dim Campo As String
		Dim TipologiaCampo As TipologiaCampo
		Dim Valore As String
		Dim DataBase As String
		Dim CampoCodice As String
		Dim CampoDescrizione As String
		Dim CondizioneRicerca As String
		Dim Obbligatorio As Boolean
		Dim Ordine As Integer
		Dim UtilizzaComeFiltro As Boolean
	End Structure

	''' <summary>
	''' TipoBloccoInsolvente and TipoBloccoFido use the same TipoBloccoMov enum as the Blk* fields
	''' of ParametriFinanziari.
	''' </summary>
	Public Structure ConfigBlocchiElemento
		Dim DocDaBloc As String
		Dim TipoBloccoInsolvente As TipoBloccoMov
		Dim TipoBloccoFido As TipoBloccoMov
		Dim ConsideraProgven As Boolean
		Dim ConsideraOrdVen As Boolean
		Dim ConsideraOrdVenAll As Boolean
		Dim ConsideraDDtVenDaFatt As Boolean
	End Structure

	Public Structure AllegatoElemento
		Dim Chiave As Integer
		Dim TipoElemento As String
		Dim CodiceElemento As String
		Dim CodiceDocumento As Integer
		Dim Descrizione As String
		Dim TipoDocumento As String
	End Structure

	Public Structure EsenzioneCONAI
		Dim Stato As String
		Dim Chiave As Integer
		Dim Elemento As String
		Dim TipoElemento As String
		Dim NumeroDich As String
		Dim DataDich As Integer
		Dim DataInizio As Integer
		Dim DataFine As Integer
		Dim PercEsen As Decimal
		Dim ClasseConai As String
	End Structure

	Public Structure ListaElementi
		Dim Chiave As Integer
		Dim Descrizione As String
		Dim ElementiAggiunti As String
		Dim ElementiEsclusi As String
	End Structure

	Public Structure ConfCalcVett
		Dim Chiave As Integer
		Dim CodVettore As String
		Dim Adr As FunzioniProdotti.UtilizzareAdr
		Dim Prodotto As String
		Dim Famiglia As String
		Dim Causale As String
		Dim Nazione As Integer
		Dim LocEstEU As FunzioniAnagrafiche.LocaEst
		Dim PesoDa As Decimal
		Dim VolumeDa As Decimal
		''' <summary>
		''' Left unset, this reads as PesoVolume.NonImpostato (0).
		''' </summary>
		Dim PesoVol As PesoVolume
		Dim Ordine As Integer
	End Structure


#End Region

#Region " Enumerazioni"

	''' <summary>
	''' Only three distinct values exist: NONSPEC and Pr alias 0, while PA and Pubblica alias 1.
	''' Converting a value to text may return any name sharing it (1 may print as PA), so store and
	''' compare the number, not the name.
	''' </summary>
	Enum PaPr
		SoggettoPrivato = 0
		PubblicaAmministrazione = 1
		Esonerato = 2
		NONSPEC = SoggettoPrivato : PA = PubblicaAmministrazione : Pr = SoggettoPrivato : Pubblica = PubblicaAmministrazione
	End Enum

	Enum OrigineElemento
		AnagraficaElementi
		AnagraficaHR
		Tutto
	End Enum

	''' <summary>
	''' Although it sits in the enum region, this is a structure, embedded by value in
	''' AnagraficaElementi.AttributiFinanziari.
	''' </summary>
	Structure ParametriFinanziari

		Dim Inuse As Boolean
		Dim UserInuse As String
		Dim PrgInuse As String
		Dim PWData As Date
		Dim PWUtente As String
		Dim PWProgramma As String
		Dim Stato As String
		Dim Codice As Integer
		Dim Elemento As String
		Dim TipoElemento As String
		Dim ModalitaPagamento As String
		Dim ModalitaCalcDataScad As FunzioniModalitaPagamento.ModalitaCalcDataScad
		Dim ModalitaSpedizione As String
		Dim ModalitaConsegna As String
		Dim Vettore As String
		Dim DaysAntSped As Integer
		Dim IBAN As String
		Dim Banca As String
		Dim AssoggettamentoFiscale As String
		Dim ScontiIncodizionatiSuRighe As String
		Dim NonConsiderareScontoIncondizionato As Boolean
		Dim ListinoVendita As String
		Dim ListinoAcquisto As String
		Dim ListinoContoLavoro As String
		Dim ProvvigioneCapozona As Decimal
		Dim RimuoviProvvCapozona As Boolean
		Dim ProvvigioneAgente As Decimal
		Dim RimuoviProvvAgente As Boolean
		Dim ProvvigioneNegozio As Decimal
		Dim RimuoviProvvNegozio As Boolean
		Dim AliasRagioneSocialeContabilita As String
		Dim Etichette As String
		Dim ContoStandard As String
		Dim NonSolvente As Boolean 'Elementi bloccati
		''' <summary>
		''' Each Blk* field is followed by its OriBlk* partner, the same pairing BloccoMovimento
		''' groups. Keep the two in step when adding another block.
		''' </summary>
		Dim BlkOffVen As TipoBloccoMov
		Dim OriBlkOffVen As OrigineBlocco
		Dim BlkOrdVen As TipoBloccoMov
		Dim OriBlkOrdVen As OrigineBlocco
		Dim BlkAllVen As TipoBloccoMov
		Dim OriBlkAllVen As OrigineBlocco
		Dim BlkDDTVen As TipoBloccoMov
		Dim OriBlkDDTVen As OrigineBlocco
		Dim BlkFatVen As TipoBloccoMov
		Dim OriBlkFatVen As OrigineBlocco
		Dim BlkFatPro As TipoBloccoMov
		Dim OriBlkFatPro As OrigineBlocco
		Dim BlkNotCre As TipoBloccoMov
		Dim OriBlkNotCre As OrigineBlocco
		Dim BlkOrdTer As TipoBloccoMov
		Dim OriBlkOrdTer As OrigineBlocco
		Dim BlkOrdAcq As TipoBloccoMov
		Dim OriBlkOrdAcq As OrigineBlocco
		Dim BlkDDTTra As TipoBloccoMov
		Dim OriBlkDDTTra As OrigineBlocco
		Dim BlkCnsParRow As TipoBloccoMov
		Dim OriBlkCnsParRow As OrigineBlocco
		Dim BlkCnsParOrd As TipoBloccoMov
		Dim OriBlkCnsParOrd As OrigineBlocco
		Dim BlkDDTinFat As TipoBloccoMov
		Dim OriBlkDDTinFat As OrigineBlocco
		Dim BlkOrdinDDT As TipoBloccoMov
		Dim OriBlkOrdinDDT As OrigineBlocco
		Dim DateLastModBlocco As Date
		Dim UserLastModBlocco As String
		Dim ValMinOrd As Decimal
		Dim ValMaxOrd As Decimal
		Dim NotaBlk As String
		Dim NotaImp As String
		Dim NotaBlkAuto As String
		Dim Note As String
		Dim BancaAppPag As String
		Dim FattCentr As FattCentralizzata
		Dim Assicurazione As String
		Dim ValFranchigia As Decimal
		Dim CodFornCorr As String
		Dim DataObsolescenza As Integer
		Dim TipoLiquidazioneProvv As TipoLiquidazioniProvv
		Dim Cig As String
		Dim Cup As String
		Dim MeseDaSost1Pag As String
		Dim GgDaSost1Pag As String
		Dim MeseSost1Pag As String
		Dim GgSost1Pag As String
		Dim MeseDaSost2Pag As String
		Dim GgDaSost2Pag As String
		Dim MeseSost2Pag As String
		Dim GgSost2Pag As String
		Dim MeseDaSost3Pag As String
		Dim GgDaSost3Pag As String
		Dim MeseSost3Pag As String
		Dim GgSost3Pag As String
		Dim ContoContropartita As String
		Dim SoggCONAI As Boolean
		Dim FattSingolaXClieSped As Boolean
		Dim PercentualeAnticipoLiquidProvv As Decimal
		Dim GiorniAnticipoLiquidProvv As Integer
		''' <summary>
		''' Defaults to SoggettoPrivato (0), the same value as NONSPEC, so an unset field cannot be
		''' told apart from an explicit private subject.
		''' </summary>
		Dim PaPr As PaPr
		Dim CodDestFatEl As String
		Dim PecDestFatEl As String
		Dim ContrattoFornitura As String
		Dim BicSwift As String
		Dim DataContratto As Integer
		Dim CodiceAmm As String
		Dim CodRitenuta As String
		Dim CentroDiCosto As String
		Dim CadenzaLiquid As CadenzaLiquidProvv
		Dim EntitaLiquid As EntitaLiquidazione
		Dim VCostoStd As String
		Dim RegimeFiscale As String
		Dim NumeroREA As String
		Dim UfficioREA As String
		Dim CapitaleSociale As Decimal
		Dim SocioUnico As Boolean
		Dim Liquidazione As Boolean
		Dim TipoSocieta As FunzioniPegasoWeb.TipoSocietà
		Dim CausaleAcqDef As String
		Dim CausaleVenDef As String
		Dim Dogana As Boolean
		Dim ModRilevRitenuta As FunzioniContabilita.ModRilevRitenuta
		Dim CodElemSost As String
		Dim MagaImpegno As String
		Dim CodCassa As String
		Dim CodEnasarco As String
		Dim TipoRigaDefAcq As TipoRigaCicloAttivo
		Dim ProdottoDefAcq As String
		Dim ContoRiepilogoA1 As String
		Dim ContoRiepilogoA2 As String
		Dim ContoRiepilogoA3 As String
		Dim DettagliRitiro As String
		Dim AspettoBeni1 As String
		Dim AspettoBeni2 As String
		Dim Priorita As FunzioniAnagrafiche.Priorita
		Dim PWInDatePfin As Date
		Dim PWInUserPfin As String
		Dim PWDataBlk As Date
		Dim PWUtenteBlk As String
		Dim PWInDateBlk As Date
		Dim PWInUserBlk As String
	End Structure

	Enum EntitaLiquidazione
		Nessuno
		Agente
		Capozona
	End Enum

	''' <summary>
	''' The values equal the months in each period (Mensile 1, Trimestrale 3, Semestrale 6, Annuale
	''' 12), with Nessuno and its alias NonDefinita both 0. Any other integer cast to this type has
	''' no name and prints as a bare number.
	''' </summary>
	Enum CadenzaLiquidProvv
		Nessuno = 0
		Mensile = 1
		Trimestrale = 3
		Semestrale = 6
		Annuale = 12
		NonDefinita = Nessuno
	End Enum

	Public Enum TipoControllo
		TotaleInOrdine = 0
		DataConsegna = 1
	End Enum

	Public Enum TipoConfronto
		Minore = 0
		Maggiore = 1
	End Enum

	Public Enum Comportamento
		NonSpedire = 0
		Nota = 1
	End Enum

	''' <summary>
	''' Only four distinct values exist: NonRecuperare 0, RecuperaTutti -1, RecuperaPrimo 2 and
	''' RecuperaDefault 3; every other member is an alias. Similar-looking names map to different
	''' values: Nessuno, None and indirizzo_nessuno equal RecuperaTutti (-1), while Nessuna,
	''' NoRecupero and NonRecuperarli equal NonRecuperare (0), so check the value when picking one.
	''' No member has value 1, and an unset field reads as NonRecuperare.
	''' </summary>
	Enum ModalitaRecuperoindirizzi
		NonRecuperare = 0
		RecuperaTutti = -1
		RecuperaPrimo = 2
		RecuperaDefault = 3
		NoRecupero = NonRecuperare : NessunIndirizzo = NonRecuperare : Nessuna = NonRecuperare : NessunoIndirizzo = NonRecuperare : NessunoSolo = NonRecuperare
		NoIndirizzi = NonRecuperare : NoRecuperaIndirizzo = NonRecuperare : LeggiSenzaIndirizzi = NonRecuperare : AnagraficaSenzaIndirizzi = NonRecuperare : RecuperaNoIndirizzo = NonRecuperare
		Vuoto = NonRecuperare : mri_Nessuno = NonRecuperare : NON_GESTIRE_DESTINAZIONE_MERCE = NonRecuperare
		Nessuno = RecuperaTutti : None = RecuperaTutti : Tutti = RecuperaTutti : TuttiBusiness = RecuperaTutti : TuttiEccetto = RecuperaTutti : TuttiGliIndirizzi = RecuperaTutti : LeggiTuttiIndirizzi = RecuperaTutti : TotaleCompleto = RecuperaTutti
		tuttiIPrincipali = RecuperaTutti : AnagraficaConIndirizziLegali = RecuperaTutti : Predefiniti = RecuperaTutti : SoloPrincipali = RecuperaTutti
		PrimoIndirizzo = RecuperaPrimo : PrimoIndirizzoAvanzato = RecuperaPrimo : PrimoIndirizzoTrovato = RecuperaPrimo : PrimoAttivoSenzaScelta = RecuperaPrimo : PrimaSpedizioneDelGruppo = RecuperaPrimo : IndirizzoPrimaSede = RecuperaPrimo
		Qualsiasi = RecuperaPrimo
		[Default] = RecuperaDefault : IndirizzoDiDefault = RecuperaDefault : IndirizzoPredefinito = RecuperaDefault : Predefinita = RecuperaDefault : Predefinito = RecuperaDefault : Predefinitoperelemento = RecuperaDefault
		PredefinitoVendita = RecuperaDefault : RecuperoIndirizzoDefault = RecuperaDefault : RecuperoIndirizzoPredefinito = RecuperaDefault : SoloPredefinito = RecuperaDefault : Standard = RecuperaDefault : IndirizzoPrincipale = RecuperaDefault
		RecuperaIndirizzoPrincipale = RecuperaDefault : MostraPrincipale = RecuperaDefault : SoloPrincipale = RecuperaDefault : SoloIndirizzoPrincipale = RecuperaDefault : SedePrincipale = RecuperaDefault : principale = RecuperaDefault
		Primario = RecuperaDefault : MioIndirizzo = RecuperaDefault : Sede = RecuperaDefault : SedeLegale = RecuperaDefault : SoloSedeLegale = RecuperaDefault : PrendiSedeLegale = RecuperaDefault
		indirizzolegale = RecuperaDefault : IndirizzoLegaleFatturazione = RecuperaDefault : Fatturazione = RecuperaDefault : IndirizzoFatturazione = RecuperaDefault : SedeFatturazione = RecuperaDefault : SoloPrimarioFatturazione = RecuperaDefault
		FatturaElettronica = RecuperaDefault : Intestatario = RecuperaDefault : Spedizione = RecuperaDefault : IndirizzoSpedizione = RecuperaDefault : Indirizzoaspedizione = RecuperaDefault : LeggiIndirizzoSpedizione = RecuperaDefault
		RedirectIndirizzoSpedizione = RecuperaDefault : Destinazione = RecuperaDefault : indirizzoArrivo = RecuperaDefault : UnSoloIndirizzoDiSpedizioneEDiFatturazione = RecuperaDefault : UnoSpecifico = RecuperaDefault : Terzo = RecuperaDefault
		TipoOrdine = RecuperaDefault : PerRagioneSociale = RecuperaDefault : CollocatoreAziende = RecuperaDefault : AnagraficaCollegata = RecuperaDefault : IndirizzoElementoLegame = RecuperaDefault : RecuperaIndirizzoPrefPag = RecuperaDefault
		PRN = RecuperaDefault
		LegalePreferenziale = RecuperaDefault : indirizzo = RecuperaDefault : NonRecuperarli = NonRecuperare : indirizzo_nessuno = RecuperaTutti
	End Enum

	''' <summary>
	''' Nessuno and its alias NonDefinito are 0, the default; Fatturato 1 and Pagato 2 are the only
	''' other values.
	''' </summary>
	Enum TipoLiquidazioniProvv
		Nessuno = 0
		Fatturato = 1
		Pagato = 2
		NonDefinito = Nessuno
	End Enum

	''' <summary>
	''' SI aliases Centralizzata (1) and NonSpecificata aliases NonCentralizzata (0); Singola (2) is
	''' the only value with a single name.
	''' </summary>
	Enum FattCentralizzata
		NonCentralizzata = 0
		Centralizzata = 1
		Singola = 2
		NonSpecificata = NonCentralizzata : SI = Centralizzata
	End Enum

	Enum PesoVolume
		NonImpostato = 0
		Peso = 1
		Volume = 2
	End Enum

	''' <summary>
	''' NoPrenotazione aliases Nessuna (0), leaving two distinct values.
	''' </summary>
	Enum PrenotazioneSpedizione
		Nessuna = 0
		RichiestaPrenotazione = 1
		NoPrenotazione = Nessuna
	End Enum

#End Region

#Region " Funzioni di Annulla/Ripristina/Elimina fascia oraria"

	''' <summary>
	''' In PegasoWeb non dovrebbero essere gestite le fasce orarie, per inserirle comunque in Plus ho deciso di utilizzare 
	''' dei campi che non verranno gestiti da PegasoWeb. Verrà quindi quasi sempre richiamata queste funzioni solo 
	''' da Plus 
	''' </summary>
	Public Function AnnullaFasciaOraria(ByVal CodClieFatt As String,
									ByVal CodClieSped As String,
									ByVal CodIndirizzo As Integer) As Boolean
		' Owns its connection and transaction for a stand-alone call. Code already inside a
		' transaction should call the overload taking DBdata and DBTrann, so this change commits
		' or rolls back with its other work.
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBTrann As Odbc.OdbcTransaction = Nothing
		Try
			'Connessione al DB
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			'Attivazione transazione
			DBTrann = DBdata.BeginTransaction
			' The inner overload logs and swallows its own errors, so its failures arrive here as
			' False. This Catch only sees errors from opening, beginning the transaction or
			' committing.
			Dim Risultato As Boolean = AnnullaFasciaOraria(DBdata, DBTrann, CodClieFatt, CodClieSped, CodIndirizzo)
			' On False nothing is committed and no explicit rollback runs; the pending transaction
			' is dropped when the Finally closes the connection.
			If Risultato Then DBTrann.Commit()
			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			' DBTrann is still Nothing when the connection failed to open or the transaction could
			' not begin.
			If DBTrann IsNot Nothing Then DBTrann.Rollback()
			Return False
		Finally
			' Runs after Return as well as after errors, so the connection is released on success
			' and failure alike.
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <inheritdoc cref="AnnullaFasciaOraria(ByVal CodClieFatt As String, ByVal CodClieSped As String, ByVal CodIndirizzo As Integer)" />
	Public Function AnnullaFasciaOraria(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTrann As Odbc.OdbcTransaction, ByVal CodClieFatt As String,
									ByVal CodClieSped As String,
									ByVal CodIndirizzo As Integer) As Boolean
		Try
			' The license check sits inside the Try, so an invalid license is logged and gives
			' False instead of throwing to the caller.
			If Not Login.validLicense Then
				Throw New Exception("er_validLicense")
			End If
			'Preparazione della Stringa di Query
			Dim StrSQL As String
			' Rows are not removed: cancelling sets STATO to 'A' and refreshes PWUTENTE, PWDATA
			' and PWPROGRAMMA, so RipristinaFasciaOraria can bring them back by clearing STATO.
			StrSQL = "UPDATE an_enti_fasceora"
			' ODBC binds the two ? markers by position, so the parameters added below must stay in
			' the order PWUTENTE then PWPROGRAMMA; the @ names play no part in matching.
			StrSQL = StrSQL & " SET PWUTENTE=?,"
			StrSQL = StrSQL & " PWDATA=CURRENT_TIMESTAMP,"
			StrSQL = StrSQL & " PWPROGRAMMA=?,"
			StrSQL = StrSQL & " STATO='A'"   'A=Annullato
			' Matches rows with empty or NULL DITTA as well as the current Login.Azienda, so
			' shared rows are cancelled too.
			StrSQL = StrSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
			' Customer codes go into the text as quoted literals after Utility.ValidateString,
			' unlike the audit values, which go through parameters.
			StrSQL = StrSQL & " AND CLIEFATT='" & Utility.ValidateString(CodClieFatt, 4) & "'"
			StrSQL = StrSQL & " AND CLIESPED='" & Utility.ValidateString(CodClieSped, 4) & "'"
			' CodIndirizzo is an Integer, so it is appended as a bare number without quotes.
			StrSQL = StrSQL & " AND CODICEINDI=" & CodIndirizzo
			''Preparazione del comando
			Dim DBCommand As New Odbc.OdbcCommand(StrSQL, DBdata, DBTrann)
			' Appending an empty string turns Nothing into "", so the parameter is never sent as
			' null.
			DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
			DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
			' ''Aggiornamento della data
			If DBCommand.ExecuteNonQuery() <= 0 Then
				Throw New Exception("er_AnnullaFasciaOraria")
			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' In PegasoWeb non dovrebbero essere gestite le fasce orarie, per inserirle comunque in Plus ho deciso di utilizzare 
	''' dei campi che non verranno gestiti da PegasoWeb. Verrà quindi quasi sempre richiamata queste funzioni solo 
	''' da Plus 
	''' </summary> 
	Public Function RipristinaFasciaOraria(ByVal CodClieFatt As String,
									ByVal CodClieSped As String,
									ByVal CodIndirizzo As Integer) As Boolean
		' Same wrapper as AnnullaFasciaOraria; only the inner call differs.
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBTrann As Odbc.OdbcTransaction = Nothing
		Try
			'Connessione al DB
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			'Attivazione transazione
			DBTrann = DBdata.BeginTransaction
			Dim Risultato As Boolean = RipristinaFasciaOraria(DBdata, DBTrann, CodClieFatt, CodClieSped, CodIndirizzo)
			If Risultato Then DBTrann.Commit()
			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If DBTrann IsNot Nothing Then DBTrann.Rollback()
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <inheritdoc cref="RipristinaFasciaOraria(string, string, int)" />
	Public Function RipristinaFasciaOraria(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTrann As Odbc.OdbcTransaction, ByVal CodClieFatt As String,
									ByVal CodClieSped As String,
									ByVal CodIndirizzo As Integer) As Boolean
		Try
			If Not Login.validLicense Then
				Throw New Exception("er_validLicense")
			End If
			'Preparazione della Stringa di Query
			Dim StrSQL As String
			' Uses the same four-part filter as the cancel query, so a restore with the same
			' arguments reaches exactly the rows a cancel marked 'A'. STATO is not tested, so
			' matching rows that are already active are rewritten and counted too.
			StrSQL = "UPDATE an_enti_fasceora"
			StrSQL = StrSQL & " SET PWUTENTE=?,"
			StrSQL = StrSQL & " PWDATA=CURRENT_TIMESTAMP,"
			StrSQL = StrSQL & " PWPROGRAMMA=?,"
			StrSQL = StrSQL & " STATO=''"      'Vuoto = Attivo
			StrSQL = StrSQL & " WHERE (DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')"
			StrSQL = StrSQL & " AND CLIEFATT='" & Utility.ValidateString(CodClieFatt, 4) & "'"
			StrSQL = StrSQL & " AND CLIESPED='" & Utility.ValidateString(CodClieSped, 4) & "'"
			StrSQL = StrSQL & " AND CODICEINDI=" & CodIndirizzo
			''Preparazione del comando
			Dim DBCommand As New Odbc.OdbcCommand(StrSQL, DBdata, DBTrann)
			DBCommand.Parameters.AddWithValue("@PWUTENTE", Login.Utente & "")
			DBCommand.Parameters.AddWithValue("@PWPROGRAMMA", Login.ApplicazioneDelTab & "")
			' ''Aggiornamento della data
			If DBCommand.ExecuteNonQuery() <= 0 Then
				Throw New Exception("er_RipristinaFasciaOraria")
			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

	''' <summary>
	''' In PegasoWeb non dovrebbero essere gestite le fasce orarie, per inserirle comunque in Plus ho deciso di utilizzare 
	''' dei campi che non verranno gestiti da PegasoWeb. Verrà quindi quasi sempre richiamata queste funzioni solo 
	''' da Plus 
	''' </summary> 
	Public Function EliminaFasciaOraria(ByVal CodClieFatt As String,
									ByVal CodClieSped As String,
									ByVal CodIndirizzo As Integer) As Boolean
		Dim DBdata As New Odbc.OdbcConnection
		Dim DBTrann As Odbc.OdbcTransaction = Nothing
		Try
			'Connessione al DB
			DBdata.ConnectionString = Login.DBAziendaString
			DBdata.Open()
			'Attivazione transazione
			DBTrann = DBdata.BeginTransaction
			' Unlike cancel and restore, this path removes the rows, so RipristinaFasciaOraria has
			' nothing to bring back afterwards.
			Dim Risultato As Boolean = EliminaFasciaOraria(DBdata, DBTrann, CodClieFatt, CodClieSped, CodIndirizzo)
			If Risultato Then DBTrann.Commit()
			Return Risultato
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			If DBTrann IsNot Nothing Then DBTrann.Rollback()
			Return False
		Finally
			If DBdata.State <> ConnectionState.Closed Then DBdata.Close()
		End Try
	End Function

	''' <inheritdoc cref="EliminaFasciaOraria(string, string, int)" />
	Public Function EliminaFasciaOraria(ByRef DBdata As Odbc.OdbcConnection, ByRef DBTrann As Odbc.OdbcTransaction, ByVal CodClieFatt As String,
									ByVal CodClieSped As String,
									ByVal CodIndirizzo As Integer) As Boolean
		Try
			'Preparazione della Stringa di Condizioni
			Dim Condizioni As New Collections.Specialized.StringCollection
			Condizioni.Add("(DITTA IS NULL OR DITTA='' OR DITTA='" & Login.Azienda & "')")
			Condizioni.Add("CLIEFATT='" & Utility.ValidateString(CodClieFatt, 4) & "'")
			Condizioni.Add("CLIESPED='" & Utility.ValidateString(CodClieSped, 4) & "'")
			Condizioni.Add("CODICEINDI=" & CodIndirizzo)
			'Eliminazione della fascia oraria
			If Utility.DeleteRecord(DBdata, DBTrann, "an_enti_fasceora", Condizioni, True) <= 0 Then
				Throw New Exception("er_EliminaFasciaOraria")
			End If
			Return True
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
			Return False
		End Try
	End Function

#End Region

End Class
