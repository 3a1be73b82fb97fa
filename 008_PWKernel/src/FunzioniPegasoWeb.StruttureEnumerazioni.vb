' Declares the shared data types of the FunzioniPegasoWeb partial class: enumerations, plain
' field-only structures and delegate signatures that the class's other parts pass around. Apart
' from a debug-only text dump of an availability-movement list, nothing here has behaviour. Many
' enums give one integer several alias names, so code that compares values treats aliases as the
' same member. The structures are value types: assigning one copies its fields, but fields holding
' an ArrayList, List or Label still point at the same object after the copy.
Imports System.Xml.Serialization
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports TelnoVan.TelnoVan
Imports System.Data.Odbc
Imports System.Math
Imports System.Net.Mime.MediaTypeNames
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Collections.Generic

Partial Public Class FunzioniPegasoWeb

	Partial Public Class CalcoloDisponibilita

		''' <summary>
		''' Nessuna is 0, so a field of this type that was never assigned reads as Nessuna.
		''' </summary>
		Public Enum ModalitaCalcolo
			Nessuna
			DataDisponibilita
			DisponibilitaSuOrdine
			DataArrivoMerce
		End Enum

		Partial Public Class ListaMovimentiDisponibilita
			Inherits List(Of MovimentoDisponibilita)

#If DEBUG Then
			''' <summary>
			''' Compiled only in DEBUG builds; release builds fall back to the inherited List
			''' ToString. Output is bracketed text in which each movement's own ToString, called
			''' with a four-space indent, is wrapped in "  {" and "  }" lines.
			''' </summary>
			Public Overloads Overrides Function ToString() As String

				' An empty list returns "[]" directly, so no empty bracket block with dangling
				' newlines is produced.
				If Me.Count = 0 Then
					Return "[]"
				Else
					Return "[" & Environment.NewLine _
					& Me.Select(Function(m) "  {" & Environment.NewLine & m.ToString("    ") & Environment.NewLine & "  }").Concat("," & Environment.NewLine) _
					& Environment.NewLine & "]"
				End If

			End Function
#End If

		End Class

	End Class

	Public Structure ApplicazioneDiAvvio
		Public Applicazione As String
		Public Pagina As Integer
	End Structure

	''' <summary>
	''' Nessuno is -1 because 0 is the real OffVen function, so an unassigned field of this type
	''' reads as OffVen, not Nessuno.
	''' </summary>
	Public Enum BloccoMov_Funzione As Integer
		Nessuno = -1
		OffVen = 0
		OrdVen = 1
		AllVen = 2
		DDTVen = 3
		FatVen = 4
		FatPro = 5
		NotCre = 6
		OrdTer = 7
		OrdAcq = 8
		DDTTra = 9
		OrdPrz = 10
		CnsParRow = 11
		CnsParOrd = 12
		OrdinDDT = 13
		DDTinFat = 14
		ValoriOrdine = 15
		''' <summary>
		''' These aliases share their targets' values: EmissioneOrdine is 13, FatturaVendita is 14,
		''' and VenditaIT and MovimentazioneMagazzino are both 4. A Select Case cannot tell an alias
		''' from its target, and ToString on a shared value may return any of its names.
		''' </summary>
		EmissioneOrdine = OrdinDDT
		FatturaVendita = DDTinFat
		VenditaIT = FatVen : MovimentazioneMagazzino = FatVen
	End Enum

	''' <summary>
	''' No member has value 2, and Testata is the same value (3) as OrdineVendita.
	''' </summary>
	Public Enum BloccoMov_Soggetto As Integer
		Prodotto = 0
		Elemento = 1
		OrdineVendita = 3
		DDTVendita = 4
		Testata = OrdineVendita
	End Enum

	''' <summary>
	''' Tipo defaults to stringa (0) when the structure is left unassigned.
	''' </summary>
	Public Structure CampoTabella
		Public Tabella As String
		Public Campo As String
		Public Tipo As TipoCampo
		Public DBRif As String
		Public TabRif As String
		Public CodRif As String
		Public DescRif As String
		Public UsaDitta As Boolean
		Public Link As Boolean
		Public LinkUrl As String
		Public Multiplo As Boolean
		Public CharSep As String
		Public [Enum] As String
		Public AppDict As String
		''' <summary>
		''' Nothing until assigned; a copy of the structure shares the same ArrayList instance.
		''' </summary>
		Public ListaAggregate As ArrayList
		Public EnableX As Boolean
		Public EnableY As Boolean
		Public EnableVal As Boolean
		Public EnableFilt As Boolean
	End Structure

	''' <summary>
	''' This delegate and CheckParameterPermission have the same signature but are distinct types,
	''' so an instance of one cannot be assigned directly to a variable of the other.
	''' </summary>
	Public Delegate Function CheckFunctionPermission() As Boolean

	Public Delegate Function CheckParameterPermission() As Boolean

	''' <summary>
	''' Default and its alias Nessuna are -1, so an unassigned Complessita field reads as Scarsa
	''' (0), not Default.
	''' </summary>
	Public Enum Complessita As Integer
		[Default] = -1
		Scarsa = 0
		Bassa = 1
		Media = 2
		Alta = 3
		MoltoAlta = 4
		Nessuna = [Default]
	End Enum

	''' <summary>
	''' Its enum fields start at their zero member when unassigned: RifOrdini and RifTesto/RifNumero
	''' read Nessuno, UM reads Pegaso, ValoreInCausale reads Nothing, TipoRifFattEle reads Nessuno
	''' and DichEsen reads Causale.
	''' </summary>
	Public Structure ConfigFattEle
		Public Chiave As Integer
		Public LocEst As FunzioniAnagrafiche.LocaEst
		Public Causale As String
		Public Elemento As String
		Public RifOrdini As RifOrdini
		Public NsDDT As Boolean
		Public RifAttivita As Boolean
		Public Vettore As Boolean
		Public Pdf As Boolean
		Public Contratto As Boolean
		Public CompetenzaServizi As Boolean
		''' <summary>
		''' Reference field: copying the configuration does not copy the product list.
		''' </summary>
		Public Prodotti As ArrayList
		Public TipoDato As String
		Public RifTesto As RifTipoDato
		Public RifNumero As RifTipoDato
		''' <summary>
		''' Stored as text, not as a number, so any numeric use has to parse it.
		''' </summary>
		Public NumeroDecimali As String
		Public IndizzoResa As TipoIndirizzoResa
		Public UM As TipoUM
		Public TipoDatoCessioneEDI As String
		Public TipoCessioneEDI As Boolean
		Public PrefissoInCausale As String
		Public ValoreInCausale As TipoInCausale
		Public PrefissoRifFattEle As String
		Public TipoRifFattEle As TipoRifFattEle
		Public DichEsen As MostraDichEsen
		Public NoStornoOmaggi As Boolean
		Public RegexOrdinePW As String
		Public RegexDDTPW As String
		Public QtaStornoOmaggiZero As Boolean
		Public RigaPesi As Boolean
		Public IgnoraScadenzeZero As Boolean
		Public StampaLotti As Boolean
		Public TipoDatoLotti As String
		Public UsaUMVendita As Boolean
	End Structure

	Public Structure ConfigFattEleSuppl
		Public Chiave As Integer
		Public Elemento As String
		Public RifOrdini As RifOrdini
		Public DDT As Boolean
		Public Prodotti As ArrayList
	End Structure

	''' <summary>
	''' TipoProdotto starts at 1, so an unassigned Prodotto holds 0, which matches no named member.
	''' </summary>
	Public Structure ConfigProdotto
		Public Prodotto As TipoProdotto
		Public Valore As String
	End Structure

	Public Structure ContiContDefault
		Public Ciclo As FunzioniAnagrafiche.TipoCausale
		Public ContoStandard As String
		Public CentroDiCosto As String
		Public VoceDiCosto As String
		Public LocaleEstero As FunzioniAnagrafiche.LocaEst
		Public Omaggio As Boolean
		Public ScontoPagamento As Boolean
		Public TipoRiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo
		Public Causale As String
		Public Chiave As Integer
	End Structure

	''' <summary>
	''' IsValid defaults to resultConvalidation 0, which is the IsValid member, so an unassigned
	''' result already reads as valid.
	''' </summary>
	Public Structure ConvalidationApplication
		Public IsValid As resultConvalidation
		Public ErrorMessage As String
		''' <summary>
		''' Holds a reference to a web Label control; copies of the structure share that control.
		''' </summary>
		Public HtmlResul As System.Web.UI.WebControls.Label
	End Structure

	Public Enum EnabledFor As Integer
		AsseX = 0
		AsseY = 1
		Valore = 2
		Filtri = 3
	End Enum

	''' <summary>
	''' Normale is 0, so an unassigned EsitoLogin reads as a successful login. The gaps between
	''' codes (10, 20 ... 82) leave the values in between unnamed.
	''' </summary>
	Public Enum EsitoLogin As Integer
		Errore = -1
		Normale = 0
		NoUtente = 10
		UtenteBloccato = 20
		LoginNonAbilitato = 30
		PasswordErrata = 40
		NonAbilitatoEsterno = 50
		PasswordScaduta = 70
		NessunAccesso = 80
		NessunaAzienda = 81
		NessunGruppo = 82
		' names the login callers in 003 use
		ErroreGenerico = Errore : NONE = Errore : Valido = Normale : UserOK = Normale : NONE_ERROR = Normale
		KO_NoUser = NoUtente : USER_NON_TROVATO = NoUtente : UtenteInesistente = NoUtente : LoginNonValido = PasswordErrata : PASSWORD_ERRATA = PasswordErrata
		UTENTE_BLOCCATO = UtenteBloccato : LoginFailed_UserLocked = UtenteBloccato : ABILITAZIONE_NON_ABILITATA = LoginNonAbilitato
		PASSWORD_SCADUTA = PasswordScaduta : PasswordExpired = PasswordScaduta : KO_ScadenzaPasscode = PasswordScaduta
		UTENTE_DISABILITATO_PER_ESTERNI = NonAbilitatoEsterno : LoginNonValidoEsterno = NonAbilitatoEsterno
		UTENTE_DISABILITATO = NessunAccesso : UtenteNonValido = NessunAccesso : UTENTE_NON_MAPPATO = NessunaAzienda : LoginNonValidoEsterno1 = NessunaAzienda : TEAM_DISABILITATO = NessunGruppo : LoginNonValidoEsterno2 = NessunGruppo
		''' <summary>
		''' These two codes have no aliases and sit above every other result code.
		''' </summary>
		EseguiRedirectLogonDll = 90 : WaitMFA = 91
	End Enum

	''' <summary>
	''' UrlCodice is ByRef, so the generator can replace the caller's URL variable; the other
	''' arguments are passed by value.
	''' </summary>
	Public Delegate Sub GeneratoreHTMLConf(Configurazione As confCodici, ContControllo As System.Web.UI.Control, ClientID As String, ByRef UrlCodice As String, VecchioCodice As String, ParteCodiceCorrsipondente As String, NomeCampo As String)

	Public Structure InsLegameUserElem
		Public Codice As String
		Public Tipo As TipoEleCollegato
	End Structure

	Public Structure IntestazioneAzienda
		Public Codice As String
		Public RagioneSociale As String
		Public Recapito1 As String
		Public Recapito2 As String
		Public Recapito3 As String
		Public Telefono1 As String
		Public Telefono2 As String
		Public Telefono3 As String
		Public Telefono4 As String
		Public Telefono5 As String
		Public Mail1 As String
		Public Mail2 As String
		Public Mail3 As String
		Public Mail4 As String
		Public Mail5 As String
		Public Web As String
		Public PartitaIva As String
		Public CodiceFiscale As String
		Public CapSociale As String
		Public Cciaa As String
		Public RegistroImp As String
		Public Rea As String
		Public Nmeccanografico As String
	End Structure

	Public Structure ModelloMailSistema
		Public Codice As String
		Public Descrizione As String
		''' <summary>
		''' SMTPInfo is a structure, so this field is copied along with the mail model.
		''' </summary>
		Public SMTP As SMTPInfo
		Public CC As String
		Public CCN As String
		Public ConfermaLettura As Boolean
		Public Lingua As String
		Public Oggetto As String
		Public Corpo As String
	End Structure

	Public Enum MostraDichEsen As Integer
		Causale = 0
		NotaTestata = 1
		NotaFondo = 2
	End Enum

	''' <summary>
	''' Unassigned, SendMail reads NonInviare and Tipo reads Generica, both value 0.
	''' </summary>
	Public Structure Notifica
		Public Ditta As String
		Public Chiave As Integer
		Public KOrigine As String
		Public ProgrammaOrigine As String
		Public TitoloNotifica As String
		Public DescNotifica As String
		Public Link As String
		Public UtenteNotifica As String
		Public DataOraNotifica As DateTime
		''' <summary>
		''' Kept separately from DataOraNotifica, so one time can change without losing the other.
		''' </summary>
		Public DataOraNotificaOriginale As DateTime
		Public DataCreazione As DateTime
		Public UserCreazione As String
		Public Letto As Boolean
		Public Consegnato As Boolean
		Public Pinned As Boolean
		Public SendMail As SendMail
		Public Mostrata As Boolean
		Public Tipo As TipoNotifica
	End Structure

	''' <summary>
	''' The delegate receives the system connection and its transaction, so an implementation can
	''' run its lookup inside the caller's open transaction.
	''' </summary>
	Public Delegate Function RecuperoUtenteDaMSDelegate(Login As TelnoVan.TelnoVan.StrutturaLogin, Utility As TelnoVan.TelnoVan, DBSys As OdbcConnection, DBSysTran As OdbcTransaction) As String

	Public Enum RifOrdini As Integer
		Nessuno = 0
		OrdineCliente = 1
		ConfermaPegaso = 2
		Ordine_Conferma = 3
	End Enum

	Public Enum RifTipoDato As Integer
		Nessuno = 0
		Nad = 1
		Edi = 2
		RagioneIntestatarioDDT = 3
		IndirizzoDDT = 4
		CodiceGLN = 5
		CodiceNegozio = 6
	End Enum

	''' <summary>
	''' Port is a UShort, limited to 0–65535; an unassigned structure carries port 0.
	''' </summary>
	Public Structure SMTPInfo
		Public Server As String
		Public User As String
		Public Password As String
		Public Port As UShort
		Public SSL As Boolean
		Public Sender As String
	End Structure

	''' <summary>
	''' Each named value equals its day count (30, 60, 90), so the value can be used directly as a
	''' number of days. An unassigned field reads as Mai (0), not Default (-1).
	''' </summary>
	Public Enum ScadenzaPwd As Integer
		[Default] = -1
		Mai = 0
		_30gg = 30
		_60gg = 60
		_90gg = 90
	End Enum

	''' <summary>
	''' Si and Forzato both equal DaInviare (1), and NO and NonInviata both equal NonInviare (0), so
	''' code that reads the value cannot tell which name was used.
	''' </summary>
	Public Enum SendMail As Integer
		NonInviare = 0
		DaInviare = 1
		Inviata = 2
		Riassunto = 3
		InviatoRiassunto = 4
		' names callers in 003/008/017 use
		Si = DaInviare
		Forzato = DaInviare
		NonInviata = NonInviare
		NO = NonInviare
	End Enum

	Public Structure StrutturaAccesso
		Public Chiave As Integer
		Public Utente As String
		Public Azienda As String
		Public Gruppo As String
		Public Stato As String
		Public ProgrammaAvvio As String
		Public TimeOut As Integer
		Public Pagina As Integer
		Public CentroDiCostoDefault As String
		Public Predefinito As Boolean
	End Structure

	Public Structure StrutturaAccessoApplicazione
		Public Utente As String
		Public Azienda As String
		Public Gruppo As String
		Public Stato As String
		Public ProgrammaAvvio As String
		Public TimeOut As Integer
		Public Pagina As Integer
		Public Applicazione As String
		Public GruppoFunzioni As String
		Public Funzione As String
		Public Valore As String
	End Structure

	Public Structure StrutturaApplicazione
		Public Applicazione As String
		''' <summary>
		''' Reference field: copies of the structure share one function list.
		''' </summary>
		Public ListaFunzioni As List(Of TelnoVan.TelnoVan.StrutturaFunzione)
	End Structure

	Public Structure StrutturaAzienda
		Public Codice As String
		Public Stato As String
		Public Descrizione As String
		Public DBString As String
		Public DB2String As String
		Public DBGlobalString As String
		Public DBArchivioString As String
		Public DocPath As String
		Public TemplatePath As String
		Public CodeMap As String
		Public Gruppo As String
		Public AliasAzienda As String
		Public Citta As String
		Public Indirizzo As String
		Public Provincia As String
		Public Nazione As String
		Public Valuta As String
		Public PartitaIva As String
		Public CodiceFiscale As String
		Public Cap As String
		Public Telefono As String
		Public Fax As String
		Public ImagesPath As String
		Public Iva As String
		Public Icona As String
		Public ProvUffRegImp As String
		Public NumREA As String
		''' <summary>
		''' Decimal keeps the share capital exact, with no binary floating-point rounding.
		''' </summary>
		Public CapitaleSociale As Decimal
		Public SocioUnico As Boolean
		Public StatoLiquidazione As Boolean
		Public RegimeFiscale As String
		''' <summary>
		''' An unassigned TipoSoc reads as Ss (0) rather than Nessuno (-1).
		''' </summary>
		Public TipoSoc As TipoSocietà
		Public DataAgg As Integer
		Public Versione As String
		Public Lingue As String
		Public Logo As String
		Public DataUpdate As Integer
		Public ColoreAzienda As String
	End Structure

	Public Structure StrutturaBancaAzienda
		Public Inuse As Integer
		Public Prginuse As String
		Public Userinuse As String
		Public Stato As String
		Public CodiceAzienda As String
		Public CodiceBanca As String
		Public Iban As String
		Public Sia As String
		Public Descrizione As String
		Public PwData As DateTime
		Public PwUtente As String
		Public PwProgramma As String
		Public Localita As String
		Public Indirizzo As String
		Public Civico As String
		Public Cap As String
		Public Provincia As String
		''' <summary>
		''' Nazione is numeric here, while StrutturaAzienda holds it as text.
		''' </summary>
		Public Nazione As Integer
		Public Telefono As String
		Public Fax As String
		Public Cellulare As String
		Public Email As String
		Public Nota As String
		Public Bic As String
		Public ContoCorrente As String
		Public ContoCoge As String
		Public Riferimento As String
		Public ContoRiba As String
		Public PortafoglioRiba As String
		Public ContoRibaAnticipi As String
		Public Predefinito As Boolean
		Public GGAccreditoRiba As Integer
		Public AutoEsitoEffetti As Boolean
		Public CUC As String
		Public AutoPagaSepa As Boolean
		Public RaggruppaPagaRiba As Boolean
		Public RaggruppaPagaSepa As Boolean
		Public ContoAccreditoRiba As String
		Public ContoAccreditoRibaAnticipi As String
		Public ContoAnticipoBon As String
		Public ContoTransAntBon As String
		''' <summary>
		''' Decimal, so percentage calculations avoid floating-point rounding.
		''' </summary>
		Public PercAntBon As Decimal
		Public RaggrAccAntBon As Boolean
	End Structure

	Public Structure StrutturaContatore
		Public Inuse As Integer
		Public UserInuse As String
		Public PrgInuse As String
		Public Stato As String
		Public Ditta As String
		Public Codice As String
		Public Descrizione As String
		Public Elemento As String
		''' <summary>
		''' Anno and Numero are separate integers, so a counter value is identified by year plus
		''' number.
		''' </summary>
		Public Anno As Integer
		Public Numero As Integer
	End Structure

	Public Structure StrutturaGruppo
		Public Codice As String
		Public Stato As String
		Public Descrizione As String
		Public GruppoAziende As String
		Public EMail As String
	End Structure

	Public Structure StrutturaGruppoAzienda
		Public Codice As String
		Public Stato As String
		Public Descrizione As String
		Public PassWord As String
		Public NumSessioni As String
		''' <summary>
		''' Unassigned, PassComplex reads Scarsa (0) and GGScadPass reads Mai (0), not their Default
		''' members.
		''' </summary>
		Public PassComplex As Complessita
		Public GGScadPass As ScadenzaPwd
		Public NumTentativiLogin As Integer
		Public DocumentPassword As String
		Public DefLoginAbilitati As TelnoVan.TelnoVan.TipologiaLogin
	End Structure

	Public Enum TipoCalcoloPrimaDisponibilita As Integer
		Nessuno = 0
		PrimaDispLibera = 1
		PrimaDispDataRichiesta = 2
	End Enum

	''' <summary>
	''' An unassigned field reads as stringa (0).
	''' </summary>
	Public Enum TipoCampo As Integer
		stringa = 0
		data = 1
		bool = 2
		[enum] = 3
		codice = 4
		intero = 5
		decimale = 6
		datetime = 7
		timestamp = 8
	End Enum

	Public Enum TipoEleCollegato As Integer
		Nessuno = 0
		Elemento = 1
		Dipendente = 2
		''' <summary>
		''' Every alias collapses onto Elemento (1) or Dipendente (2), so only three distinct values
		''' exist.
		''' </summary>
		cliente = Elemento : Elementi = Elemento : dipendenti = Dipendente : eleDipendenti = Dipendente : DipendenteHR = Dipendente : Operatore = Dipendente : Utente = Dipendente : Entita = Elemento
	End Enum

	Public Enum TipoInCausale As Integer
		''' <summary>
		''' The brackets let the keyword Nothing serve as a member name; its value is 0.
		''' </summary>
		[Nothing] = 0
		Regione = 1
		Nad = 2
		Edi = 3
		ContattoSpedizione = 4
		CodiceGLN = 5
		CodiceNegozio = 6
	End Enum

	Public Enum TipoIndirizzoResa As Integer
		Nessuno = 0
		DDTVendita = 1
		CodNegozio_Nota = 2
	End Enum

	Public Enum TipoNotifica As Integer
		Generica = 0
		Prj_Alert = 1
		Standard = Generica
		NOTIFICA = Generica
	End Enum

	Public Enum TipoProdotto As Integer
		Pegaso = 1
		Ean = 2
		RiferimentoCliente = 3
		Commessa = 4
		Descrizione = 5
	End Enum

	Public Enum TipoRifFattEle As Integer
		Nessuno = 0
		Causale = 1
		RifAmm = 2
		RifTesto = 3
		RifNum = 4
	End Enum

	''' <summary>
	''' Value 3 is unused, so the numbers jump from Sas (2) to Spa (4).
	''' </summary>
	Public Enum TipoSocietà As Integer
		Nessuno = -1
		Ss = 0
		Snc = 1
		Sas = 2
		Spa = 4
		Srl = 5
		Srls = 6
		Sapa = 7
		NonSpecificata = Nessuno
	End Enum

	Public Enum TipoUM As Integer
		Pegaso = 0
		EDI = 1
	End Enum

	''' <summary>
	''' Private, so only code inside FunzioniPegasoWeb can declare values of this structure.
	''' </summary>
	Private Structure confCausaleNumeratoreDoc
		Public Ciclo As FunzioniAnagrafiche.TipoCausale
		Public TipoCausale As String
		Public CodCausale As String
		Public OrdVen As String
		Public AllVen As String
		Public DDTVen As String
		Public PKList As String
		Public FatVen As String
		Public FatPro As String
		Public DichLEsp As String
		Public OffVen As String
		Public OrdAcq As String
		Public OrdTer As String
		Public DDTTra As String
		Public Fatfor As String
		Public ordPro As String
	End Structure

	''' <summary>
	''' Unassigned, tipo and tipoDescAuto read as anno (0) and tipoContatore as normale (0).
	''' </summary>
	Public Structure confCodici
		Public gruppo As String
		Public codice As String
		Public ordine As Integer
		Public strTipo As String
		Public tipo As tipoConfCodici
		Public lunghezza As Integer
		Public anno As Integer
		Public valore As String
		Public tabella As String
		Public database As String
		Public elementi As String
		Public ricercaCodice As String
		Public ricercaDescrizione As String
		Public ricercaCondizione As String
		Public ricaricaOnChange As Boolean
		Public lunghezzaFissa As Boolean
		Public tipoContatore As tipoContatoreConfCod
		Public descrizione As String
		Public sigla As String
		Public ordineDescAuto As Integer
		Public tipoDescAuto As tipoConfCodici
		Public tabellaDescAuto As String
		Public databaseDescAuto As String
		Public ricercaCodiceDescAuto As String
		Public ricercaDescrizioneDescAuto As String
		Public condizioneDescAuto As String
		Public valoreDescAuto As String
		Public OrdineCodiceParte1 As Integer
		Public OrdineCodiceParte2 As Integer
		Public OrdineCodiceParte3 As Integer
		Public OrdineCodiceParte4 As Integer
	End Structure

	''' <summary>
	''' Lanciato is 0, so an unassigned result reads as launched.
	''' </summary>
	Public Enum esitoLanciaJob As Integer
		Lanciato = 0
		inCoda = 1
		locked = 2
		Errore = 3
	End Enum

	Public Structure infoJob
		Public Codice As String
		Public Ditta As String
		Public Percorso As String
		Public PercorsoDizionario As String
		Public Origine As String
		Public DataBaseOrigine As String
		Public UserOrigine As String
		Public PasswordOrigine As String
		Public TabellaOrigine As String
		Public Destinazione As String
		Public DataBaseDestinazione As String
		Public UserDestinazione As String
		Public PasswordDestinazione As String
		Public TabellaDestinazione As String
		Public Indici As String
		Public Azione As String
		Public LimiteInizio As String
		Public LimiteFine As String
		Public CampiDaImportare As String
		Public WhereConditions As String
		Public Nascosto As Boolean
		Public Semaforo As String
	End Structure

	''' <summary>
	''' Unassigned, statoJob reads inAttesa and tipoJob reads system, both 0.
	''' </summary>
	Public Structure jobMonitor
		Public Chiave As Integer
		Public codiceJob As String
		Public tipoJob As jobsType
		Public utenteImmissione As String
		Public DataOraImmissione As DateTime
		Public sessionID As String
		Public Parametri As String
		Public codaJob As String
		Public Inizio As DateTime
		Public Fine As DateTime
		Public statoJob As jobsState
		Public Avanzamento As String
		Public noteEsito As String
		Public kJobSched As Integer
		Public Analizzato As Boolean
		Public credentialUser As String
		Public credentialPwd As String
		Public Hide As Boolean
		''' <summary>
		''' Start-time bounds are stored as Decimal, not as DateTime.
		''' </summary>
		Public oraMinAvvio As Decimal
		Public oraMaxAvvio As Decimal
	End Structure

	Public Structure jobScheduler
		Public Chiave As Integer
		Public codiceJob As String
		Public tipoJob As jobsType
		Public utenteImmissione As String
		Public DataOraImmissione As DateTime
		Public sessionID As String
		Public Parametri As String
		Public codaJob As String
		Public credentialUser As String
		Public credentialPwd As String
		Public Hide As Boolean
		Public Ripeti As String
		Public oraInizio As Decimal
		Public oraFine As Decimal
		Public Ricorsivo As Integer
		Public nextStart As DateTime
	End Structure

	''' <summary>
	''' Fine is the same value (2) as Completato.
	''' </summary>
	Public Enum jobsState As Integer
		inAttesa = 0
		inCorso = 1
		Completato = 2
		Errore = 3
		Locked = 4
		Fine = Completato
		' names callers in 001/006/013/014 use
		Schedulato = inAttesa
		inattesadiavvio = inAttesa
		ready = inAttesa
		Programmed = inAttesa
		Deffered = inAttesa
		inEsecuzione = inCorso
		runnig = inCorso
		Running = inCorso
		complete = Completato
		Completed = Completato
		terminato = Completato
		Abended = Errore
		eseguitoInErrore = Errore
		eseguitoInErroreGestito = Errore
		Occupato = Locked
		semaforoRosso = Locked
		''' <summary>
		''' startStopLettura maps to inCorso (1) and FineLavoro to Completato (2). Every alias in
		''' this enum shares a value with one of the five base states.
		''' </summary>
		startStopLettura = inCorso : FineLavoro = Completato
	End Enum

	''' <summary>
	''' Every named job kind on the next line equals user (1), so the stored value only separates
	''' system (0) from user jobs.
	''' </summary>
	Public Enum jobsType As Integer
		system = 0
		user = 1
		Utilità = user : GenerazioneReport = user : SyncFunctionsJob = user : job_command = user : AggiornamentoDati = user : ImportStandard = user : RESTbasedProcLink = user : SoloLancio = user : ReportWriter = user : Batch = user : Produzione = user
	End Enum

	Public Enum modDisponibilita As Integer
		classica = 0
		esclScorta = 1
		qtaMenoImp = 2
	End Enum

	''' <summary>
	''' Error is -1 and IsValid is 0, so an unassigned result reads as valid.
	''' </summary>
	Public Enum resultConvalidation As Integer
		[Error] = -1
		IsValid = 0
		NoLicense = 1
		NoAuthorized = 2
		maxAllowedConnections = 3
		' names 017 uses; NonValido: Login.ascx refuses the session (max sessions)
		valid = IsValid
		''' <summary>
		''' InvalidEXPDate shares NoLicense (1), while InvalidMaxUserNumber and NonValido share
		''' maxAllowedConnections (3).
		''' </summary>
		InvalidEXPDate = NoLicense
		InvalidMaxUserNumber = maxAllowedConnections
		NonValido = maxAllowedConnections
	End Enum

	''' <summary>
	''' Values run from 0 to 15 without gaps; an unassigned field reads as anno.
	''' </summary>
	Public Enum tipoConfCodici As Integer
		anno = 0
		valoreFisso = 1
		numProg = 2
		numAnnuale = 3
		ricercaSingola = 4
		stringa = 5
		numSubordinato = 6
		SoloNumProg = 7
		Altro = 8
		valoreCodice = 9
		intero = 10
		combo = 11
		comboNonVuoto = 12
		numDipendente = 13
		Separatore = 14
		numMax = 15
	End Enum

	''' <summary>
	''' normale is 0, so a counter type that was never set reads as normale.
	''' </summary>
	Public Enum tipoContatoreConfCod As Integer
		normale = 0
		autoBloccato = 1
		autoNascosto = 2
	End Enum

End Class
