' Declares the types shared by the TelnoVan partial class: two constructors that set Login, the
' serializable session record StrutturaLogin, several small data structures and a large set of
' enumerations. StrutturaLogin carries the user, company, connection-string, path and mail
' settings of a session. It answers whether a movement date falls in the company's blocked period
' by reading DATABLOCCOMOV from ParametriAziendali, and it can copy itself with its own parameter
' table. Many of the enumerations give several names to one value, so those aliases compare equal
' and cannot be told apart once assigned. An enum field that is never set holds 0, which in some
' of these enums matches no named member.
Imports System.Data.Odbc

Partial Public Class TelnoVan

	''' <summary>
	''' Keeps the given StrutturaLogin object itself, not a copy, so later changes made through
	''' either reference show in both; LoginValue.Clone() gives an independent session instead.
	''' </summary>
	Public Sub New(ByVal LoginValue As StrutturaLogin)
		Login = LoginValue
	End Sub

	Public Sub New()
		' Starts with an empty session: strings are Nothing, numbers 0, Booleans False and enum
		' fields their 0 member, such as DBType MySQL and TipoLogin LoginSSO; with
		' ParametriAziendali Nothing, DataMovimentoBloccata returns False for every date.
		Login = New StrutturaLogin
	End Sub

	''' <summary>Session of a logged user: company, group, connection strings, paths, mail settings.</summary>
	<Serializable>
	Public Class StrutturaLogin
		''' <summary>
		''' Two language codes exposed as constants; as plain strings they compare case-sensitively
		''' under default String equality, so "it" does not equal LNG_IT.
		''' </summary>
		Public Const LNG_IT As String = "IT"
		Public Const LNG_EN As String = "EN"
		''' <summary>
		''' Because the class is marked Serializable, every field, including the backing fields of
		''' the auto-properties below, is written when an instance is serialized; for that to
		''' succeed, the keys and values put in ParametriAziendali must be serializable too.
		''' </summary>
		Public Utente, Username, Password, NomeUtente, CognomeUtente, DescrizioneUtente, EMail, Stampante, UtenteZetaFax, CultureInfo As String
		Public Azienda, AliasAzienda, GruppoAzienda, ValutaAzienda, NazioneAzienda, NAZIONE, IVAAzienda, Gruppo, UserGroupsList As String
		Public DBAzienda2String, DBArchivioString, DBGlobalString As String
		' properties, so they can also be read as DBString() and DBAziendaString()
		Public Property DBString As String
		Public Property DBAziendaString As String
		''' <summary>
		''' Holds MySQL (0) until assigned, because an enum field starts at 0; UnDefined is -1 and
		''' has to be set explicitly to mark an unknown engine.
		''' </summary>
		Public DBType As DBType
		Public Lingua, SessionID, SessionLogin, Menu As String
		Public Property IDLogin As String
		Public ApplicazioneDelTab, TitoloDelTab, TitoloApplicazioneDelTab, Icona, IconaArgo, ColoreArgomento As String
		Public RootPath, AliasWeb, Image, Storage, TempPath, DocPath, ImagePath, TemplatePath, PWArchivioPath, MessaggiIstantaneiPath As String
		Public IndirizzoVecchiaPWNET, RangeIndirizziInterni As String
		''' <summary>
		''' SMTPPort starts at 0 and SMTPSSL at False in a new session, until they are assigned.
		''' </summary>
		Public SMTP, SMTPUser, SMTPPassword, MAILSender As String
		Public SMTPPort As Integer
		Public SMTPSSL As Boolean
		Public validLicense As Boolean
		''' <summary>
		''' Company parameters looked up by name; DataMovimentoBloccata reads the DATABLOCCOMOV
		''' entry from it. The table is Nothing until assigned, and Clone gives the copy a table of
		''' its own.
		''' </summary>
		Public ParametriAziendali As Hashtable
		Public MagazziniNonAutorizzati, ElementoCollegato, DipendenteHR As String
		''' <summary>
		''' TipoLogin starts as LoginSSO and TipoUtente as UtenteFinale, both the 0 members, so a
		''' session built with the parameterless constructor reports those values until they are
		''' set.
		''' </summary>
		Public TipoLogin As TipologiaLogin
		Public TipoUtente As TipologiaUtente
		''' <summary>
		''' Browser is the only named AppType and has value 0, so this field already holds Browser
		''' in a new session.
		''' </summary>
		Public AppType As AppType
		Public NumeroMaxTab As Integer
		' the tab of the login (0 the first), as pw_user_session's TAB: the session key is IDLogin_TabSelezionata
		Public TabSelezionata As Integer
		Public TimeOut As Integer

		''' <summary>True when Data falls on or before the company's stock-movement block date (parameter DATABLOCCOMOV).</summary>
		Public Function DataMovimentoBloccata(ByVal Data As Date) As Boolean
			' Returns False when the table is missing or has no DATABLOCCOMOV entry, so a company
			' without the parameter never has a blocked date.
			If ParametriAziendali Is Nothing OrElse Not ParametriAziendali.ContainsKey("DATABLOCCOMOV") Then Return False
			Dim Blocco As Date
			' Concatenating with an empty string turns a Nothing value into "", which fails to
			' parse. Date.TryParse reads the text with the current culture, so the stored text has
			' to follow that culture's date order. Any text that fails to parse gives False rather
			' than an exception.
			If Not Date.TryParse(ParametriAziendali("DATABLOCCOMOV") & "", Blocco) Then Return False
			' Both sides drop their time of day, so the comparison is by calendar day and the
			' block day itself counts as blocked: a movement at any hour on Blocco's day returns
			' True, and one on the following day returns False.
			Return Data.Date <= Blocco.Date
		End Function

		''' <summary>
		''' Overload for dates held as an eight-digit integer in year, month, day order, the same
		''' layout named by DateColType.yyyymmdd.
		''' </summary>
		Public Function DataMovimentoBloccata(ByVal Data As Integer) As Boolean
			Dim Giorno As Date
			' TryParseExact accepts only text that fits the yyyyMMdd pattern, so 0 (text "0") or
			' any negative value fails and gives False. AndAlso skips the Date overload after a
			' failed parse, so the company parameter is read only for a valid day.
			Return Date.TryParseExact(Data.ToString, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, Giorno) AndAlso DataMovimentoBloccata(Giorno)
		End Function

		''' <summary>
		''' Returns a session that can be changed without touching this one's fields or parameter
		''' table.
		''' </summary>
		Public Function Clone() As StrutturaLogin
			' MemberwiseClone copies every field, including the properties' backing fields, as is;
			' the strings are shared but immutable, so assigning a new value on the copy leaves
			' the original unchanged.
			Dim Copia As StrutturaLogin = DirectCast(MemberwiseClone(), StrutturaLogin)
			' A Hashtable is a reference type, so without this line both sessions would share one
			' table. Hashtable.Clone makes a shallow copy: keys added or removed on the copy stay
			' local, while mutable objects stored as values are still shared. A Nothing table
			' stays Nothing in the copy.
			If ParametriAziendali IsNot Nothing Then Copia.ParametriAziendali = DirectCast(ParametriAziendali.Clone(), Hashtable)
			Return Copia
		End Function
	End Class

	''' <summary>
	''' Value type, so assigning or passing a RecordLock copies all four fields; a callee's changes
	''' reach the caller only through ByRef or a return value. A new value has isLock False, both
	''' codes Nothing and result stResult.no (0).
	''' </summary>
	Public Structure RecordLock
		Public isLock As Boolean
		Public UserCode As String
		Public ApplicationCode As String
		Public result As stResult
	End Structure

	Public Class ResultBlk
		Public Parametri, Parametri2, Nota, Messaggi As String
		''' <summary>
		''' A shallow copy is enough because every field is an immutable String: setting a field on
		''' the clone replaces its reference and never alters the source.
		''' </summary>
		Public Function Clone() As ResultBlk
			Return DirectCast(MemberwiseClone(), ResultBlk)
		End Function
	End Class

	''' <summary>
	''' In a new value both flags are False and all strings Nothing. Being a Structure, an item read
	''' from a List or other collection is a copy, so an edit to it has to be written back.
	''' </summary>
	Public Structure ModuloApplicazione
		Public Applicazione, Modulo, Descrizione, Icona, Url, Argomento, RouteMobile As String
		Public Mobile, Vecchia As Boolean
	End Structure

	''' <summary>
	''' StrutturaFunzione and StrutturaParametro declare matching fields but are distinct types, so
	''' neither converts to the other and moving data means copying field by field. A new value has
	''' Tipologia 0, which matches no named TipologiaCampo member, since the lowest is Numero (1).
	''' </summary>
	Public Structure StrutturaFunzione
		Public Programma, GruppoFunzioni, Codice, Valori, Database, Condizione, RicercaCodice, RicercaDescrizione, Livello, Commento, DipendenzaDaParametro, DipendenzaDaModulo As String
		Public Tipologia As TipologiaCampo
	End Structure

	''' <summary>
	''' Same layout as StrutturaFunzione with GruppoParametri in place of GruppoFunzioni; Tipologia
	''' also starts at the unnamed value 0.
	''' </summary>
	Public Structure StrutturaParametro
		Public Programma, GruppoParametri, Codice, Valori, Database, Condizione, RicercaCodice, RicercaDescrizione, Livello, Commento, DipendenzaDaParametro, DipendenzaDaModulo As String
		Public Tipologia As TipologiaCampo
	End Structure

	Public Structure Argument
		Public Codice, Descrizione, Hex, Icona, Classe As String
		Public Ordine As Integer
	End Structure

	Public Structure ApplicationPageConfiguration
		Public Applicazione, Title, TitleTab, Ascx As String
	End Structure

	''' <summary>
	''' listApplist is Nothing in a new value and needs an ArrayList assigned before items are
	''' added; copying the structure copies only the reference, so all copies share the same list.
	''' </summary>
	Public Structure AgomentAppList
		Public codArgo, descArgo, classe As String
		Public listApplist As ArrayList
	End Structure

	''' <summary>
	''' A class, so instances are shared by reference; DataScadenza and DataInserimento start at
	''' Date.MinValue and Sequenza at 0 until set.
	''' </summary>
	Public Class RichiestaResetPassword
		Public Utente, Token, Mail, Provenienza As String
		Public DataScadenza, DataInserimento As Date
		Public Sequenza As Integer
	End Class

	''' <summary>Which profit values of a document row were forced by hand; stored as a number in FORZATURE.</summary>
	Public Enum ProfittiForzati
		''' <summary>
		''' The only named value. A VB enum variable can still hold any Integer, so converting
		''' another FORZATURE number succeeds, and ToString of such a value gives the number itself.
		''' </summary>
		Nessuno = 0
	End Enum

	''' <summary>One result line of a background job (dt job monitor rows: CHIAVE, CHIAVEJOB, TIPO, CODICE, PARAMETRI, LIVELLO).</summary>
	Public Class jobResultInfo
		''' <summary>
		''' Tipo and Livello start at their 0 members, jobResultType.Err and jobResultLevel.Warning,
		''' so a line created without setting them reads as Err at Warning level.
		''' </summary>
		Public Chiave, ChiaveJob As Integer
		Public Tipo As jobResultType
		Public Codice, Parametri As String
		Public Livello As jobResultLevel
	End Class

	''' <summary>
	''' The value equals the constant's name, so FILTRO_DATA_ANNO and the literal text
	''' "FILTRO_DATA_ANNO" are interchangeable in comparisons.
	''' </summary>
	Public Const FILTRO_DATA_ANNO As String = "FILTRO_DATA_ANNO"

	Public Enum MatchType
		''' <summary>
		''' OnlyNumbers is 0, so an unassigned MatchType means OnlyNumbers, not SQL. The opening
		''' block gives the 28 distinct values 0 to 27, and every member after it is an alias of one
		''' of them.
		''' </summary>
		OnlyNumbers = 0
		EMail = 1
		Number = 2
		DecimalComma = 3
		SQL = 4
		SQLServer = 5
		Oracle = 6
		AS400 = 7
		DecimalDot = 8
		fileName = 9
		Nota_TextBoxToDataBase = 10
		Nota_DataBaseToTextBox = 11
		Nota_DataBaseToCella = 12
		Nota_DatabaseToReport = 13
		DecimalToHour = 14
		HourToDecimal = 15
		RegularExpression = 16
		JavaScript = 17
		[Date] = 18
		Time = 19
		''' <summary>
		''' Values 20 to 22 are declared out of order, with SimpliString 22 before Xml 21 and
		''' FattEle 20; each value is explicit, so the order has no effect.
		''' </summary>
		SimpliString = 22
		Xml = 21
		FattEle = 20
		PegasoToXML_AutoScout = 23
		XML_AutoScoutToPegaso = 24
		ASCII = 25
		ECommerce = 26
		Pdf_RichContent = 27
		''' <summary>
		''' From here every member is an alias, and most equal SQL (4): Testo, Generico, Password
		''' and the others are the same number, so a Select Case or = test on any of them matches
		''' all of them. ToString on a value shared by several names returns one of them without a
		''' fixed choice, so a logged name can differ from the alias written in code while the
		''' number stays 4.
		''' </summary>
		Stringa = SQL
		SqlString = SQL
		AlphaNumeric = SQL
		Generico = SQL
		Exact = SQL
		Alfanumerico = SQL
		STR_TESTUALE_SINTETICO = SQL
		SqlText = SQL
		TagValue = SQL
		Generic = SQL
		Testo = SQL
		NoSymbol = SQL
		Between = SQL
		Text = SQL
		All = SQL
		[String] = SQL
		StringaSQL = SQL
		Codice = SQL
		ComparingValue = SQL
		Miglioria = SQL
		StringaLibera = SQL
		Equals = SQL
		DoubleQuote = SQL
		TextSearch = SQL
		StringaIntera = SQL
		NormalText = SQL
		NotNumber = SQL
		Stretta = SQL
		''' <summary>
		''' StrictMatch resolves to JavaScript (17), not SQL; Strong, Url, Guid, JS, JsValue,
		''' Integers and the other members set to JavaScript all carry 17.
		''' </summary>
		StrictMatch = JavaScript
		Intero = SQL
		NoSpace = SQL
		SimpleText = SQL
		Precisa = SQL
		ExactMatch = SQL
		Generico_costretto = SQL
		Comune = SQL
		StringaSenzaAccenti = SQL
		Espressione = SQL
		Numeric = SQL
		Carattere = SQL
		Stringa_SQL = SQL
		Letter = SQL
		Contained = SQL
		Standard = SQL
		Full = SQL
		StringaNumerica = SQL
		Esatto = SQL
		StringaGenerica = SQL
		SpazioTr = SQL
		FreeText = SQL
		CommandExactString = SQL
		''' <summary>
		''' NomeFile is fileName (9); File, FileSystem, FileName_64 and the other fileName aliases
		''' also carry 9.
		''' </summary>
		NomeFile = fileName
		Completo = SQL
		AlfaNumericPlus = SQL
		TestoNormale = SQL
		DataBase = SQL
		NoApici = SQL
		NonSpecificato = SQL
		ForInsert = SQL
		SOLO_NUMERI_LETTERE_SPAZI = SQL
		SoloCaratteriAlfanumericiConSegni = SQL
		DefaultColumn = SQL
		Nessuno = SQL
		Numero = SQL
		InnerText = SQL
		CompleteString = SQL
		Stringa_Libera = SQL
		Message = SQL
		ExactString = SQL
		All_punct_exept_slash = SQL
		RigaCampo = SQL
		Tutto = SQL
		TestoLibero = SQL
		AlphaNumeric_ = SQL
		OnlyLettersNumbersAndSegni = SQL
		UniCode = SQL
		CodiceFilter = SQL
		AlphanumericOnly = SQL
		CharD = SQL
		NumberOrString = SQL
		NumericOnly = SQL
		GeneralText = SQL
		None = SQL
		VarChar = SQL
		GenericText = SQL
		NoLetterOrNumber = SQL
		FullMatch = SQL
		Space = SQL
		WithoutApic = SQL
		CaseInsensitive = SQL
		Note = SQL
		StringaNote = SQL
		AcceptAlsoEmpty = SQL
		DotComma = SQL
		AlphaNumericExtended = SQL
		Contains = SQL
		allwaysLike = SQL
		AllString = SQL
		CodiceCausale = SQL
		AlfaNumericExtended = SQL
		ApoN = SQL
		Contenuto = SQL
		TextValue = SQL
		NessunoTipo = SQL
		PLAIN_TEXT = SQL
		CharsAlphaNumericWithSpacePunDotComma = SQL
		NumericExtended = SQL
		AllInText = SQL
		StringPerDB = SQL
		NoSQLInjenction = SQL
		NumberAndText = SQL
		Others = SQL
		NothingAllowed = SQL
		CharsAlphaNumericWithSpace = SQL
		Complete_String = SQL
		Alfanumerical = SQL
		bNumeric_Alpha = SQL
		Upper = SQL
		STRING_NORMAL = SQL
		ConvertNumber = SQL
		Strong = JavaScript
		Specific = SQL
		NoMatch = SQL
		Complete = SQL
		Exact_String = SQL
		NoPunctuaction = SQL
		SqlCommand = SQL
		MatchEqual = SQL
		MatchString = SQL
		Common = SQL
		NoSpecial = SQL
		NoSymbols_Numeric = SQL
		FormatoSql = SQL
		NoSpeciale = SQL
		AsText = SQL
		StringaAlfaNumerica = SQL
		LIKECaseSens = SQL
		TestoNoQuote = SQL
		CONTIENE = SQL
		TipoStringaSQL = SQL
		DeleteSimbol = SQL
		NotFuzzy = SQL
		Assoluto = SQL
		STRING_EQUALS = SQL
		SimpleMatch = SQL
		CM = SQL
		AtLeastOneNoSpace = SQL
		FrenchQuoted = SQL
		STRING_EXACT = SQL
		Esatta = SQL
		Literal = SQL
		SoloCaratteriAlfanumerici = SQL
		Alfawithspace = SQL
		TuttoAttaccato = SQL
		TuttaStringa = SQL
		TestoNoApice = SQL
		ALPHANUMERIC_WITH_PUNCTUATION_STRIPPED = SQL
		[isNot] = SQL
		Int = SQL
		ALLOW_ONLY_ALPHANUMERIC_DOT_COMMA_AND_SPACE = SQL
		LikeNo = SQL
		WithoutQuote = SQL
		FullAlphaNumeric = SQL
		VALORECHIAVESTRINGA = SQL
		TextBoxMemo = SQL
		EqualTo = SQL
		Folder = SQL
		FixedLen = SQL
		NoSpecialString = SQL
		Start = SQL
		NullType = SQL
		StartString = SQL
		''' <summary>
		''' [Decimal] resolves to DecimalToHour (14), not to DecimalComma (3) or DecimalDot (8).
		''' </summary>
		[Decimal] = DecimalToHour
		EqualMatch = SQL
		EsattoMaxima = SQL
		NoSimboli = SQL
		NonAccentate = SQL
		Anywhere = SQL
		ToExactly = SQL
		IsValidString = SQL
		IsEqual = SQL
		ForSQL = SQL
		CodeOrDescriptCode = SQL
		LetterNumberDash = SQL
		Url = JavaScript
		Guid = JavaScript
		RicercaNumerica = SQL
		Strict = SQL
		SqlInjection = SQL
		Stringa_Generico = SQL
		Alfanumeric = SQL
		VerificaSigla = SQL
		Domanda = SQL
		NotEmpty = SQL
		FullString = SQL
		NoCheck = SQL
		Address = SQL
		Indifferente = SQL
		No_punteggiatura = SQL
		Ci_Contiene_String = SQL
		Contain = SQL
		SoloTestoNumeri = SQL
		LikeNoString = SQL
		AsString = SQL
		CampoGenerico = SQL
		ForLooking = SQL
		NoSimbols = SQL
		''' <summary>
		''' KeepHTML, Html, RemoveQuotedHTML and Text_HTMLEncode share Nota_DataBaseToCella (12).
		''' HtmlStreep is Nota_DatabaseToReport (13), and TextBoxComments and HtmlToText are
		''' Nota_DataBaseToTextBox (11).
		''' </summary>
		KeepHTML = Nota_DataBaseToCella
		LettereNumeriSpazio = SQL
		ToSql = SQL
		ALFANUM_NULL = SQL
		StrictCharAndSpace = SQL
		[Integer] = SQL
		STR_NoApici = SQL
		campotesto = SQL
		Password = SQL
		SoloAlfanumerici = SQL
		PartialText = SQL
		NumericMatch = SQL
		Caratteristiche = SQL
		GetBracket = SQL
		MatchPassword = SQL
		Dizionario = SQL
		JollyStart = SQL
		SoloNumeriELetterE_ = SQL
		ArticoloCodice = SQL
		Html = Nota_DataBaseToCella
		AlfaNumericaEspansa = SQL
		EsattaConApiciSingoli = SQL
		MenoPercento = SQL
		String_Sql = SQL
		UCase_equal = SQL
		Libero = SQL
		Generic_Text = SQL
		Equal = SQL
		alfaNumericNospace = SQL
		Letterale = SQL
		SoloNumeriTestoNoApici = SQL
		MinorUguale = SQL
		GenericoConSpazi = SQL
		GenericoBloccoAlfanumerico = SQL
		Any = SQL
		StrictWithSingleQuote = SQL
		ALFANUMERICO_SPACE = SQL
		HtmlStreep = Nota_DatabaseToReport
		[Nothing] = SQL
		NoChar = SQL
		Qt = SQL
		NumericValue = SQL
		Descrizione = SQL
		JS = JavaScript
		AndOnlyAlphabeticCharacters = SQL
		fullPatternWSpace = SQL
		VALIDATE_STRICT = SQL
		AGZ = SQL
		OnlyAlfanumeric = SQL
		AlfaNumericoEstesoDichiarazione = SQL
		LettereNumeriSpazi = SQL
		NoPunctuation = SQL
		ConvertSize = SQL
		VicinoA = SQL
		StringaNormale = SQL
		Inizio = SQL
		NumericType = SQL
		StringaSQLInjection = SQL
		Ugual = SQL
		NotAllowed = SQL
		MatchExactly = SQL
		[LIKE] = SQL
		PartialExactMatch = SQL
		Stringa_Stretta = SQL
		ListaCodici = SQL
		LettereNumeri_EstesoConSpazio = SQL
		StartWith = SQL
		ForSQLString = SQL
		MatchSoloRigoAperto = SQL
		Eq = SQL
		Denominazione = SQL
		LikeCaseSensitive = SQL
		mtString = SQL
		BothLike = SQL
		Sicuro = SQL
		''' <summary>
		''' Numerico is Number (2), while Numero, Numeric, NumericOnly and similar numeric names are
		''' SQL (4), so the two groups hold different values.
		''' </summary>
		Numerico = Number
		StrongString = SQL
		JsValue = JavaScript
		Description = SQL
		LIKE_ = SQL
		Integers = JavaScript
		EqualString = SQL
		Semplice = SQL
		DirectMatch = SQL
		Comment = SQL
		TextBoxComments = Nota_DataBaseToTextBox
		Inizio_e_fine = SQL
		AlfaNumericoMN = SQL
		DescrittoreOggetto = SQL
		eqSmall = SQL
		VarcharLike = SQL
		AllCharsWithoutApexes = SQL
		StessoValore = SQL
		CodiceFile = SQL
		Righe = SQL
		MatchPerfect = SQL
		NoDouble = SQL
		ACARATTERE = SQL
		NON_NUMERICO = SQL
		Uguale = SQL
		strComparisonMatch = SQL
		Generici = SQL
		Everything = SQL
		File = fileName
		NoChange = SQL
		NoWildcards = SQL
		STR_Sql_Compatibile = SQL
		DateEng = SQL
		UserCode = SQL
		OnlyString = SQL
		AlphabeticOnly = SQL
		Conditional = SQL
		AnyLetter = SQL
		ConCaratteriPericolFullEscape = SQL
		StartsEqual = SQL
		CercaInizioCampo = SQL
		EGUALE = SQL
		StartsEquals = SQL
		StringaBase = SQL
		SoloSpecialChar = SQL
		AllowOnlyAlphanumeric = SQL
		AllowSpace = SQL
		Syntax = SQL
		comparabile = SQL
		MixLettersNumbersSpacesOnlyStrong = SQL
		UserName = SQL
		StringaMatchSQL = SQL
		Word = SQL
		UCase = SQL
		CostantString = SQL
		NoEspCharOk = SQL
		DBcorpo = SQL
		Device = SQL
		NomeCognome = JavaScript
		Var_DB = JavaScript
		ANonNullo = JavaScript
		ValidCharacters = SQL
		CascadeMenu = SQL
		Spazio = SQL
		CampoValore = SQL
		NotSqlWriteable = SQL
		Totale = SQL
		UpperCase = SQL
		Anything = SQL
		Percentuale = SQL
		SoloAlfaNum = SQL
		maxLenghtEAN = SQL
		AlphaNumericExt = SQL
		String_AlfaNumerico = SQL
		GenericMemo = SQL
		FileSystemName = fileName
		Beginning = SQL
		Lettera = SQL
		AlfaNumericoNoSpace = SQL
		JustStrongPunctuationString = SQL
		StrictWRQuotes = SQL
		ValidaTestoFatture = SQL
		AsciiCode = SQL
		StringaSecca = SQL
		EquivalentTo = SQL
		StringType = SQL
		NoteGenericheRapportino = SQL
		TypeTestoConMaiuscoleMinuscole = SQL
		LettereEncoding = SQL
		SqlLike = SQL
		AllStringNoWildChars = SQL
		beginString = SQL
		AlfaNumericString = SQL
		Login = SQL
		Testuale = SQL
		AllDigit = SQL
		TextOrNull = SQL
		NumericAlpha = SQL
		Compara = SQL
		AlphaNumeric_Underscore_Smaller_Bigger = SQL
		Gener_Stringa = SQL
		Testo_Intero = SQL
		ConStringhe = SQL
		StringaDB = SQL
		NormalStringLike = SQL
		Accurate = SQL
		StringaSempliceMatch = SQL
		MatchExtended = SQL
		TuttoIntero = SQL
		NonNumericoNonApice = SQL
		UnicodeString = SQL
		AllTextEqual = SQL
		VerbatimString = SQL
		AlphaNumericCustom = SQL
		EsattoConMinuscoleMaiuscolo = SQL
		Escaping = SQL
		NoHtml = JavaScript
		EscapeString = SQL
		NUMERIC_ = SQL
		WhiteSpace = SQL
		NazioneCap = JavaScript
		Primitive = SQL
		NotSqlInjection = SQL
		MemoString = SQL
		No = SQL
		FileSystemCompatible = fileName
		NumericString = SQL
		char_name = SQL
		DBQueryString = SQL
		AtributoFileCorretto = fileName
		RTFText = SQL
		STRING_DB_CODETYPE = SQL
		Strip_injection = SQL
		Listino = SQL
		DescrittoreLungo = SQL
		TuttoMaiuscolo = SQL
		Urbano = SQL
		MultiLine = SQL
		ApiciMultiLine = SQL
		AnyLetterOrNumber = SQL
		WithoutQuoteAndSpecialChars = SQL
		LettereNumeriSpaziPunteggiatura = SQL
		PWCode = SQL
		HtmlToText = Nota_DataBaseToTextBox
		RemoveQuotedHTML = Nota_DataBaseToCella
		RemoveHtml = SQL
		FileSystem = fileName
		Alfanumerici_Spazio = SQL
		MassiveSearch = SQL
		AllowWildcardMatching = SQL
		AlphaNumericNoBlankNoPoint = SQL
		[ME] = SQL
		PerParametroQuery = SQL
		Normale = SQL
		Name = SQL
		TestoMultiLinea = SQL
		ElencoDiCodici = SQL
		BoundValue = SQL
		FileNameValidation = fileName
		ComunSubject = SQL
		FromStartOfString = SQL
		NoSqlPar = SQL
		SqlMemo = SQL
		normal = SQL
		FileName_64 = fileName
		SystemObject = SQL
		FullText = SQL
		Both = SQL
		AnyChar = SQL
		RimuoviApici = SQL
		RimuoviApiciPtoVirgola = SQL
		DoppieVirgolette = SQL
		Numbers_StringNull = SQL
		FileInv = fileName
		StringadiTesto = SQL
		EsattoCase_Insensitive = SQL
		barra = SQL
		NoApex = SQL
		UsaAlmenoReplaceCaratteriSpeciali = SQL
		DaConvertireInStringaPerHTMLinClient = Nota_DataBaseToCella
		CaratteriAlfanumerici = SQL
		Costante1 = SQL
		Data = SQL
		ContainAtStart = SQL
		Left = SQL
		AlphaNumWithSpace = SQL
		NotesAllString = SQL
		RemoveFrontSlash = SQL
		SoloLettere = SQL
		APEX = SQL
		MemoText = SQL
		Editor = SQL
		StrictButPercent = SQL
		NonNumericString = SQL
		OpenCloseParenthesis = SQL
		Slash = SQL
		RemoveDangerousCharacters = SQL
		AN_DESCR = SQL
		NoSQLi = SQL
		UrlWebSite = SQL
		Generic_SQL_Text = SQL
		Filename_Number_Period_Literal = fileName
		Nome = SQL
		NotSpace = SQL
		StringaEsatta = SQL
		Articolo = SQL
		TestoSenzaAccenti = SQL
		TextaCampo = SQL
		ConStringa = SQL
		NoS = SQL
		AcceptNullOrEmptyString = SQL
		AlphabeticWithAccents = SQL
		Numerico_Punto = SQL
		SoloAlfanumericiSpazio = SQL
		DescrizioneRiga = SQL
		Md5 = SQL
		WordFilename = fileName
		Extended = JavaScript
		Search = SQL
		NoQuotes = JavaScript
		Documento = SQL
		AlfaNumericoSenzaSpazi = SQL
		NoHTMLNoQuote = JavaScript
		al_Generic = SQL
		[Long] = SQL
		SoloLettereENumeri = SQL
		Titolo = SQL
		NON_ACCETTATI = SQL
		UnoOalfanumerico = SQL
		Tutti = SQL
		Numerici = SQL
		DirectString = JavaScript
		OnlyNumber = SQL
		VisibleChar = SQL
		DigitSenzaZeroNonObbl_2 = SQL
		AsciiExtended = SQL
		NomeFileRegEx = fileName
		MIXED_Match = SQL
		AlphanumericCustomPermitted = SQL
		DefaultString = SQL
		ForDBQuotedField = SQL
		ContainSpecialCharacter = SQL
		LikeClause = SQL
		NumericInt = SQL
		Text_AttributeString = SQL
		Text_HTMLEncode = Nota_DataBaseToCella
	End Enum

	Public Enum TipoRigaCicloAttivo
		''' <summary>
		''' The five base row kinds are Prodotto 1, VoceDiSpesa 2,
		''' SoloValoreConClassificazioneLibera 3, Commento 4 and ValoreConClassificazioneLibera 5.
		''' Every other member aliases one of them or has its own number from 6 up. No member is 0,
		''' so an unset variable of this type holds a value without a name.
		''' </summary>
		Prodotto = 1
		Normale = Prodotto
		Commento = 4
		Articolo = Prodotto
		RigaArticolo = Prodotto
		Descrittiva = Commento
		Servizio = 6
		Sconto = 7
		Nota = Commento
		Merce = Prodotto
		Omaggio = 10
		VoceDiSpesa = 2
		RigaProdotto = Prodotto
		Standard = Prodotto
		Descrizione = Commento
		RigaCommento = Commento
		Descrittivo = Commento
		Testo = Commento
		POS = 18
		RigaSconto = 19
		ProdottoInMagazzino = Prodotto
		Gruppo = VoceDiSpesa
		''' <summary>
		''' RigaManodopera refers to ValoreConClassificazioneLibera, which is declared further down;
		''' enum members resolve by name across the whole enum, so it gets 5.
		''' </summary>
		RigaManodopera = ValoreConClassificazioneLibera
		Prodotti = 23
		Cliente = 24
		DistintaBase = 25
		Righe_dati_fatture_vendita = Prodotto
		Commento_TableAssociated = Commento
		Allegato = 28
		RigaMateriale = 29
		Spesa = VoceDiSpesa
		Nessuno = 31
		VENPRODOTTOANONIMO = 32
		LineaText = Commento
		RigaNormale = Prodotto
		Articoli = 35
		SpeseAccessorie = 36
		OrdineContoLavoro = 37
		VoceCosto = 38
		Lotto = Commento
		ServizioABrevePeriodo = Prodotto
		Ricambio = Prodotto
		Prodotto_fatturazione = Prodotto
		Prodotto_nuovo = 43
		RCA_Normale = Prodotto
		TestoDistinta = Commento
		''' <summary>
		''' RigaServizio takes SoloValoreConClassificazioneLibera (3), also declared further down.
		''' </summary>
		RigaServizio = SoloValoreConClassificazioneLibera
		TestoLibero = Commento
		RigaOrdine = 48
		Libera = 49
		SottoTotale = 50
		Attrezzature = 51
		Materiale = 52
		BloccoSpedizione = Commento
		ServizioScadenzaAnnuale = ValoreConClassificazioneLibera
		RigaDescrittiva = VoceDiSpesa
		Ricavo = Commento
		Prodotto_ordine_PreparazionePalletMovimenta = ValoreConClassificazioneLibera
		SoloRiferimenti = Commento
		Riferimento_Ordine = Commento
		CORPO = 60
		Classico = Prodotto
		''' <summary>
		''' Declared late but referenced above: RigaManodopera, InserimentoManuale, CommentoFinale
		''' and every other member set to ValoreConClassificazioneLibera equal 5.
		''' </summary>
		ValoreConClassificazioneLibera = 5
		SoloValore = VoceDiSpesa
		SoloValoreConClassificazioneLibera = 3
		RCA_DescrizioneAvanzamento = ValoreConClassificazioneLibera
		RigaDDT = 66
		ProdottoVario = 67
		Altro = Commento
		Trasporto = 69
		RigaFatturaVendita = 70
		ProdottoMagazzino = Prodotto
		ACQUISTO = 72
		RigaDDP = 73
		Riga = 74
		RigaEsenteIva = 75
		Lavorazione = 76
		Imballo = 77
		Bloccato = 78
		ProdottoCatalogo = Prodotto
		AcquistoTerzisti = 80
		VOCE_DI_SPESA = 81
		Corpo_movimento = Prodotto
		RigaNota = Commento
		YRiga = Commento
		FoglioMovimentoDiario = 85
		PrelevaMagazzino = Prodotto
		ArticoloVero = Prodotto
		SpeseOdV = 88
		SpeseAggiuntive = VoceDiSpesa
		InserimentoManuale = ValoreConClassificazioneLibera
		MS = 91
		ManodoperaPreventivata = 92
		ManodoperaNonPreventivata = 93
		RigaOrdineContoLavoro = 94
		DocVendita = 95
		RicevimentoLavorazione = 96
		Abbinata = 97
		Promozione = 98
		Kit = 99
		DETTAGLIO = 100
		SpeseTrasporto = SoloValoreConClassificazioneLibera
		ImportoFisso = 102
		ScontoMerce = 103
		ProdottoServizio = 104
		testo_libero = ValoreConClassificazioneLibera
		spese = 106
		Supplemento = 107
		ArticoloGestioneMagazzino = Prodotto
		RinnovoOneroso = Commento
		Titolo = Commento
		NotaRipetibile = 111
		RigaDescrizione = 112
		RigaDaOrdine = 113
		Spesa_Vendita = ValoreConClassificazioneLibera
		Prodotto_ordine_PreparazionePallet = Commento
		Commessa = Commento
		Elemento = 117
		ArticoloLibero = 118
		VenditaAlVolo = ValoreConClassificazioneLibera
		StandardEliminato = Prodotto
		''' <summary>
		''' CommentoIniziale is Commento (4), but CommentoFinale is ValoreConClassificazioneLibera
		''' (5), so the two carry different base kinds.
		''' </summary>
		CommentoIniziale = Commento
		CommentoFinale = ValoreConClassificazioneLibera
		TempoListino = 123
		Servizio_generico = 124
		StampaVuota = ValoreConClassificazioneLibera
		RigaSpeciale = Commento
		RCA_Sconto = Commento
		RigaOC = 128
		DatiAperti = 129
		Abbuoni = 130
		RigaMerceNonSconto = 131
		RigaTrasporto = 132
		spediz_addebito = 133
		spese_incasso = 134
		Contabilita = 135
		Variazione = 136
		CommentoCliente = 137
		ArrivoTrasporto = 138
		RigaMOandCLOrdineContoLavoro = 139
		RigaSpeseAccessorieOrdineFornitore = 140
		RigaCostoMaterialeDiTerziOrdineFornitore = 141
		TRA_RIGA_PRODOTTO = 142
		VENDITA = 143
		Sottoconto = 144
		Nessuna = 145
		AddebitoAccredito = 146
		DescrittivaStd1 = 147
		DescrittivaStd2 = 148
		DescrittivaNota = 149
		DescrizioneGenerica = 150
		RigaCopertura = 151
		RigaCommentoRiga = 152
		RigaSpecial = 153
		RigaKit = 154
		PrestazioneServizio = 155
		VoceSpesaAccessorie = 156
		Collegata = 157
		MDO = 158
		CommentoGenerico = 159
		Riferimento = 160
		StrutturaComposta = 161
		Composizione = ValoreConClassificazioneLibera
		Generica = 163
		Seriale = 164
		ProdottoCodice = 165
		Risorsa = 166
		Nomenclatura = 167
		A = 168
		SpeseArticolo = 169
		RigaConformità = 170
		InseritaDopaOrdineFornitore = 171
		Messa_incolonna_descrizione = 172
		Pagina_libera = 173
		Commento_libero = 174
		VoceSpesa = 175
		LavorazioneNonGestita = 176
		Fattura = 177
		RICAMBI = 178
		TrasportoSpesa = 179
		LavoroEsterno = ValoreConClassificazioneLibera
		RigaDescrizioneAllestimento = 181
		RigaTestata = 182
		RigaProdottoTesto = VoceDiSpesa
		RigaProdottoTestoPiede = SoloValoreConClassificazioneLibera
		ProdottoVarianteNota = ValoreConClassificazioneLibera
		RigaStampaDDT = 186
		ArticoloNonCodificato = 187
		Riga_vuota = 188
		ContoServizio = Commento
		ProdottoServizioOro = 190
		RigaLibera = 191
		CommentoEditoFuoriOfferta = 192
		Obsoleta = VoceDiSpesa
		ConsegnaComPeriodica = 194
		Confezione = ValoreConClassificazioneLibera
		DettaglioCosto = ValoreConClassificazioneLibera
		AccontoStorico = ValoreConClassificazioneLibera
		Preventivo = Prodotto
		ComponenteKit = 199
		Calcolo = 200
		WagesCost = 201
		RigaOrdinaria = 202
		NumerazionePaginaInizio = 203
		TR_Prodotto = Prodotto
		TR_MagVSLav = 205
		RigaGenerica = ValoreConClassificazioneLibera
		CorrispettivoDDT = 207
		Commenti = 208
		NoteStraordinarie = 209
		Bolli = 210
		MA_attivita = 211
		TipoRigaCommento = Commento
		TipoRigaDescrittivo = Commento
		RigaMerceSconto = 214
		Etichetta = 215
		ProdottoNonForzato = 216
		Link_Contabilita_Documenti = 217
		ManodoperaPura = 218
		ProdottoNonGestito = 219
		r_costo = 220
		Messaggio = 221
		CommentoAGenerazione = 222
		ModificaTotaleFattura = 223
		OneriFinanziari = 224
		RigaFatturaLibera = 225
		ORDINE = Prodotto
		BOLLABUONLAVCONTO = VoceDiSpesa
		DDTVEN = SoloValoreConClassificazioneLibera
		BOLLABUONCARICO = Commento
		DDTCOS = ValoreConClassificazioneLibera
		CicloTerminato = 231
		TrasferimentoTransitorio = 232
		Attivo = 233
		Fees = 234
		Servizi = VoceDiSpesa
		RifiutoIDM = 236
		iAbbuono = 237
		iSconto = 238
		BeneServizio = 239
		ConsegnaLavorazione = 240
		RigaDiCommento = 241
		RigaDaDescrizione = 242
		Gadget = 243
		Funzionale = 244
		ProdottoDinamico = 245
		RigaSottototale = 246
		ProdottoFinito = 247
		TotaleFatturaProforma = 248
		Bollo = 249
		SpeseDiTrasporto = 250
		Nota1 = 251
		Nota2 = 252
		Info = ValoreConClassificazioneLibera
		riga_commento = Commento
		riga_descrittiva = Commento
		Tara = 256
		Cauzione = 257
		RigaVendita = Prodotto
		RigaFatturaImmediata = VoceDiSpesa
		RigaFatturaDifferita = SoloValoreConClassificazioneLibera
		RigaOrdineCliente = Commento
		RigaOrdineFornitore = ValoreConClassificazioneLibera
		Note = Commento
		Raggruppamento = 264
		RaggruppamentoBolla = 265
		RigaImponibile = 266
		SpeseRitenuta = 267
		SpeseSoggette = 268
		ContoEconomico = 269
		Destinazione = 270
		Fisso = 271
		Commentata = 272
		NonPresentiSottoScorta = 273
		Attiva = Prodotto
		CosteGenerica = 275
		Codice = 276
		NotaDiCredito = 277
		RigaDocFatturaDiAcquisto = 278
		RigaOrdineContoLavoroSommarioIVATrasporto = 279
		RigaOrdineContoLavoroSommarioIVAVario = 280
		RigaArticoloInMagazzino = 281
		RigaNonAValore = 282
		''' <summary>
		''' Aliases in both directions make the names unreliable guides: CommentoAlPiede is Prodotto
		''' (1) and Ricavo is Commento (4), so a value of 4 matches Nota, Testo, Ricavo and every
		''' other Commento alias at once.
		''' </summary>
		ArticoloCliente = Prodotto
		Locale = 284
		RigaCommentoEvidenziato = Commento
		Corrispettivo = 286
		CONTOLAVORO = 287
		Sottoscorta = 288
		Attrezzatura = 289
		CommentoAlPiede = Prodotto
		CommentoAlporta = VoceDiSpesa
		Evasioni = SoloValoreConClassificazioneLibera
		PianoConsegne = Commento
		RigaOfferta = ValoreConClassificazioneLibera
		Avanzato = 295
		INutile = 296
		Utilizzo = 297
		ValorizzazioneOrdine = 298
		TEMPO = 299
		DDT = 300
		AprimentoScontrino = 301
		Marche = 302
		Allestimento = 303
		CESPITE = 304
		CentroLavoro = 305
		Transito = 306
		Disimpegno = 307
		ArticoloMagazzino = 308
		ArticoloNoMagazzino = 309
		SpeseImporto = 310
		Totale = 311
		Fornitore = 312
		ProduzioneEsterna = 313
		Magazzino = 314
		Attrezzaggio = 315
		Accessorio = 316
		LavorazioneEsterna = 317
		MIxOperazioniEsterne = 318
		DatiFornitore = 319
		DescrittivaIniziale = 320
		DescrittivaFinale = 321
		Saldo = 322
		Forfettaria = 323
		DescrittivaIntestazioneArticolo = Commento
		COMMESSACLIENTE = 325
		RV_LIBERA = 326
		RigaClassica = 327
		TotaleParziale = SoloValoreConClassificazioneLibera
		FineMacroblocco = VoceDiSpesa
		Righe_dati_fatture_rivalsa = 330
		Sconto_calcolato_su_imponibile = 331
		ArticoloOrdini = VoceDiSpesa
		SpeseAccessorieCMR = 333
		RIGA_PRODOTTO = Prodotto
		QuantitaLibera = ValoreConClassificazioneLibera
		VoceDiRicavo = SoloValoreConClassificazioneLibera
		PezzoLibero = Commento
		RigaStandard = Prodotto
		RigaSottocategoria2 = 339
		ProdottoConCommessa = 340
		NotaNonRipetibile = 341
		RigaAcconto = SoloValoreConClassificazioneLibera
		Splitter = 343
		ARTNOPRO = 344
		Conto = 345
		OperazioneCliente = 346
		OpertazioneTerzisti = 347
		Solo_Descrizione = Commento
		NoteImputazione = 349
		Forfait = 350
		Extra = 351
		RigaLiberaNoMag = 352
		RigaDocRiferimento = 353
		Intervento = VoceDiSpesa
		PrevisioneFuturaVendita = ValoreConClassificazioneLibera
		Prodotto_fatturazione_PreparazionePallet = VoceDiSpesa
		Prodotto_ordine = SoloValoreConClassificazioneLibera
		Protocollo = SoloValoreConClassificazioneLibera
		Accantonamento = VoceDiSpesa
		CommentoPredefinito = Commento
		CommentoLibero = Commento
		COLREG = 362
		DESART = 363
		Prodotti_cliente = 364
		Prodotti_generico = 365
		Voci_libere_senza_totale = 366
		Voci_libere_senza_totale_e_riferimentoinoradavanzamento = 367
		Sfuso = 368
		Cauzionale = 369
		Inviata = 370
		NonPrelevaMagazzino = VoceDiSpesa
		SoloNota = SoloValoreConClassificazioneLibera
		Arrotondamento = 373
		Blanck = 374
		RigaSpeseIncasso = 375
		Riferimento_contratto = 376
		Distinta = 377
		ScontoProvvisorio = 378
		VariazioneSconto = 379
		FreeRowPrezzoNero = VoceDiSpesa
		Sottolineato = SoloValoreConClassificazioneLibera
		RigaSpesa = 382
		RigaNonGestita = 383
		ProdottoNonCatalogo = 384
		TestoMagazzino = 385
		Diverso = 386
		NotaLibera = 387
		Codicefree = ValoreConClassificazioneLibera
		Valoref = VoceDiSpesa
		Valorer = SoloValoreConClassificazioneLibera
		Comment = 391
		SpeseFull = 392
		RCA_ComponenteFantasma = VoceDiSpesa
		RCA_Commento = SoloValoreConClassificazioneLibera
		TR_AddebitoAbbuono = 395
		TR_NotaLibera = Commento
		TR_VoceDiSpesa = VoceDiSpesa
		CorrispettivoOrdine = 398
		ProdottoGestioneScarichiAResiduo = 399
		ContoVisione = 400
		RientroDaContoVisione = 401
		VaiA = 402
		Variabile = Prodotto
		OrdineVendita = 404
		RigaOrdineAcquisto = 405
		RigaOrdineAcquistoNonAtteso = 406
		Continuazione = 407
		MARGINE = 408
	End Enum

	Public Enum stResult
		''' <summary>
		''' The four real outcomes are no 0, ok 1, er 2 and warning 3, and every later name aliases
		''' one of them. Because no is 0, an unset stResult, such as RecordLock.result in a new
		''' value, reads as no.
		''' </summary>
		ok = 1
		er = 2
		no = 0
		warning = 3
		Errore = er
		KO = er
		Vero = ok
		Falso = no
		Err = er
		Successo = ok
		Nessuno = no
		MagazzinoAlternativoDefault = ok
		stError = er
		Trovato = ok
		ErrBloccante = er
		[ERROR] = er
		ErrorProg = er
		NonTrovato = no
		NonPresente = no
		Completata = ok
		[True] = ok
		stErrore = er
		''' <summary>
		''' Indefinito is er (2), not no, so an undetermined outcome tests as an error.
		''' </summary>
		Indefinito = er
		Presente = ok
		er_generico = er
		[False] = no
		SI = ok
		er_Nessun_Esito = er
		noResult = no
		NoData = no
		Eseguito = ok
		esiste = ok
		NonCompletata = no
		Abortita = er
		Failed = er
		no_Esito = no
		fatal = er
		Died = er
		bug = er
		Esistente = ok
		NonEsistente = no
		stYes = ok
		err_ = er
		NotFound = no
		er_Transazione = er
		NonEsiste = no
		NOK = er
		stNO = no
		stSI = ok
		FermaDoc = ok
		ErroreImprevisto = er
		Corretto = ok
		ErroreInConnessioneInDbDati = er
		errGenerico = er
		KO_SenzaRetry = er
		Eccezione = er
		Errato = er
		WARN = warning
		positivo = ok
		er_ = er
		Succeeded = ok
		''' <summary>
		''' errTrue and errFalse are both er (2) and cannot be told apart.
		''' </summary>
		errTrue = er
		errFalse = er
		PassaDoc = no
		Found = ok
		stOK = ok
		Esito_OK = ok
		isValid = ok
		NON_TROVATO = no
		success = ok
		Informazione = warning
		Exist = ok
		noExist = no
		Vuoto = no
		''' <summary>
		''' oknoResult, notnull_OK and OK_NESSUN_DATO equal no (0), not ok; PassaDoc is no while
		''' FermaDoc is ok.
		''' </summary>
		oknoResult = no
		NOREC = no
		Annullato = er
		Allowed = ok
		true_ = ok
		false_ = no
		er_univocita_dati = er
		elementoDuplicato = er
		NessunErrore = ok
		ValoreDuplicato = er
		ArchivioNonVuoto = ok
		ArchivioVuoto = no
		OnError = er
		Record_ok = ok
		EsistenElementi = ok
		NessunElemento = no
		noErr = ok
		ResultOK = ok
		ResultKO = er
		yes = ok
		Negativo = no
		NonCompleto = no
		Succes = ok
		Fallito = er
		DUPLICATO = er
		OkMessage = warning
		ERRORE_GENERICO = er
		Fallimento = er
		NonOK = er
		stRidotto = ok
		stImpossibile = er
		Aborted = er
		withoutData = no
		EsisteNegliArchivi = ok
		ProblemiConITabelle = er
		NotEsiste = no
		resOK = ok
		errNoItemSel = no
		Modifica = ok
		Inserimento = ok
		notnull_OK = no
		null_Nessun_record = no
		avviso = warning
		codeNo = no
		codeErrore = er
		NonCorretto = er
		stWarning = warning
		ProblemaDB = er
		Doc_Non_Trovato = no
		_VERO = ok
		_FALSO = no
		ERRORI = er
		OK_NESSUN_DATO = no
		ErrProc = er
		ChiaveTrovata = ok
		Pieno = ok
		Abilitato = ok
		''' <summary>
		''' NessunDato is er (2), while NoData and NessunElemento are no (0); Bloccante, like
		''' OkMessage and avviso, is warning (3).
		''' </summary>
		NessunDato = er
		Bloccante = warning
	End Enum

	Public Enum TipoOrdine
		''' <summary>
		''' ContoLavoro is 0 and therefore the value of an unset TipoOrdine; Conto_Lavoro, OrdineCL
		''' and Conto_lavoro_fornitore alias it.
		''' </summary>
		ContoLavoro = 0
		Acquisto = 1
		Nessuno = 2
		Vendita = 3
		Produzione = 4
		OrdineAcquisto = 5
		OrdineProduzione = 6
		OrdineContoLavoro = 7
		AcquistoDiretto = 8
		AltriDocumenti = 9
		NonDefinito = 10
		OrdineFornitore = 11
		Cliente = 12
		OrdineVendita = 13
		Fornitore = 14
		Trasferimento = 15
		OrdineContoTerzi = 16
		NON_FISCALE_ENTE = 17
		''' <summary>
		''' Produzione (4) has many aliases, among them OrdineDiProduzione, ODP, OrdineCassa,
		''' Preventivo and Prebolla, so all of them equal 4. OrdineProduzione (6) and
		''' OrdinePrduzione (105) are separate values.
		''' </summary>
		OrdineDiProduzione = Produzione
		OrdineContoLavorazione = 19
		AcquistoFornitore = 20
		RichiestaMateriali = 21
		Richiesta = Nessuno
		''' <summary>
		''' Ordine_Acquisto and OrdineAC are OrdineFornitore (11), OrdineAcquisto is 5 and
		''' OrdineDiAcquisto is Acquisto (1): three distinct values for similar names.
		''' </summary>
		Ordine_Acquisto = OrdineFornitore
		OrdineAFornitore = 24
		Lavorazione = 25
		OrdineDiContoLavoro = 26
		CaricoProd = 27
		AltriCarichi = 28
		A = 29
		C = ContoLavoro
		L = OrdineProduzione
		Terzista = 32
		OrdineAcquisti = 33
		OrdineVendite = 34
		ODP = Produzione
		ContoLavoroAAA = 36
		OrdineCassa = Produzione
		Indefinito = 38
		Conto_Lavoro = ContoLavoro
		''' <summary>
		''' OrdineTerzista, Commessa and ClienteContoLavoro equal Cliente (12); Ordine_ContoLavoro,
		''' Conto and AcquistoContoLavoro equal Fornitore (14).
		''' </summary>
		OrdineTerzista = Cliente
		NessunOrdine = 41
		Conto_lavorazione = 42
		ProduzioneEsterna = 43
		Acquisti = Acquisto
		OrdineCliente = 45
		Attivo = 46
		OffertaVendita = 47
		DaFatturare = 48
		Vuoto = Nessuno
		ODL = 50
		Ordine_ContoLavoro = Fornitore
		Ordine_Vendita = Vendita
		Ordine_Produzione = Produzione
		OrdineDiAcquisto = Acquisto
		OrdineAC = OrdineFornitore
		OrdineCL = ContoLavoro
		Offerta = 57
		Fattura = 58
		Altro = 59
		''' <summary>
		''' Lavoro and OrdineDiLavorazione alias Conto_lavorazione (42), which differs from
		''' OrdineContoLavorazione (19) and OrdineLavorazione (97).
		''' </summary>
		Lavoro = Conto_lavorazione
		OrdineMerceAcquisto = 61
		notaaccreditofor = 62
		Standard = 63
		VENDITAIMMEDIATA = 64
		ProduzioneProdotti = 65
		ordineprod = 66
		ProdottoFinito = 67
		ODF = 68
		ORDINE = 69
		ImpegniXProduz = Produzione
		Generico = 71
		NonGestito = 72
		DaAcquistoNonEvaso = Acquisto
		OrdineAProduzione = 74
		ORDINE_TERZISTA = 75
		RichiestaAcquisto = Acquisto
		RichiestaProduzione = Produzione
		ProposteRiordino = 78
		Conto = Fornitore
		DerivatoDaProduzione = Vendita
		NonImpostato = 81
		ORDPRZ = 82
		AcquistoTerzista = 83
		AcquistoContoLavoro = Fornitore
		AcquistoContoDeposito = Acquisto
		clientePap = Produzione
		Cessione = 87
		Prelievo = 88
		Commessa = Cliente
		Venditore = 90
		VAR_NonDefinito = 91
		OrdineContoVisione = 92
		Prebolla = Produzione
		NONSETTATO = 94
		DDTVendita = 95
		OrdineInTransito = 96
		OrdineLavorazione = 97
		EvasioneFornitore = 98
		OrdineDiLavorazione = Conto_lavorazione
		Preventivo = Produzione
		acquis = 101
		In_uso = 102
		ClienteContoLavoro = Cliente
		Fatture_di_Vendita = 104
		OrdinePrduzione = 105
		RigaOrdine = 106
		OrdinePF = 107
		ProduzioneInHouse = 108
		AcquistoProduzione = 109
		Conto_lavoro_fornitore = ContoLavoro
		RigaLibera = Nessuno
		ORDINE_DI_ACQUISTO = 112
	End Enum

	Public Enum TipoBloccoMov
		''' <summary>
		''' Bloccante refers forward to Bloccato_Esplicito, so it is 39, and Errore, ErrDati,
		''' Blocca, FatVen and every other member set to Bloccante or Errore is 39 too. No member is
		''' 0, so an unset TipoBloccoMov holds a value without a name.
		''' </summary>
		Bloccante = Bloccato_Esplicito
		Segnalazione = 1
		FunzioneSingola = 2
		Errore = Bloccante
		Indefinito = 3
		Generici = 4
		Commerciale = 5
		Fido = 6
		Entrambi = 7
		Nessuno = 8
		ProdottoQuantita = 9
		''' <summary>
		''' Warning, Avviso, Alert, Attenzione and the other Segnalazione aliases are all 1.
		''' </summary>
		Warning = Segnalazione
		NessunBlocco = 10
		Avviso = Segnalazione
		MovimentoOrdCliente = 11
		ErrDati = Bloccante
		Riga = 12
		BloccoManuale = 13
		ConsegneParzialiOrd = 14
		ConsegneParzialiRow = 15
		WarningConsegneParzialiOrd = 16
		Blocca = Bloccante
		Utente = 17
		fisso = 18
		tempo_reale = 19
		tolleranza = 20
		Definitivo = 21
		Alert = Segnalazione
		Blocking = Bloccante
		AvvertoBlocco = Segnalazione
		Avverto = Segnalazione
		BloccoAutomatico = 22
		BloccoChiuso = 23
		BloccoAperto = 24
		ErroreGenerico = Bloccante
		NonModificabibile = 25
		NonDefinito = 26
		Variabile = 27
		''' <summary>
		''' BloccoForzaAttenzione refers forward to Forzato (34).
		''' </summary>
		BloccoForzaAttenzione = Forzato
		BloccoErrore = Bloccante
		BloccoAttenzione = Segnalazione
		Generale = 29
		''' <summary>
		''' ERR is 80 and Info is 81, outside the running sequence around them; ERR differs from
		''' Errore (39).
		''' </summary>
		ERR = 80
		Accettabile = 30
		BloccoNonChiudibile = 31
		ModificaValori = 32
		BloccoMov = 33
		blocco_error = Bloccante
		blocco_warning = Segnalazione
		Forzato = 34
		Avvertimento = Segnalazione
		Attenzione = Segnalazione
		''' <summary>
		''' BloccoElaborazione and PrimaNota are NonDefinito (26), which differs from Non_Definito
		''' (36) and NonImpostato (54).
		''' </summary>
		BloccoElaborazione = NonDefinito
		Non_Definito = 36
		Bloccato_Visibile = 37
		Bloccato_Automatico = 38
		Bloccato_Esplicito = 39
		Tutti = 40
		ElementoPlafond = 41
		ElementoPlafondFido = 42
		FatVen = Errore
		PrimaNota = NonDefinito
		BloccoWarning = Segnalazione
		BloccoBack = 45
		blocco_info = Segnalazione
		blocco_nocheck = 46
		SoloBloccanti = 47
		SoloAvvisi = 48
		DefaultBlocco = 49
		Bloccante_con_possibilita_di_variazione = 50
		MovimentoProgrammazione = 51
		MovimentoEstrazione = 52
		BloccoBloccantePreventivo = 53
		BloccoBloccante = Bloccante
		BloccoAvvertimento = Segnalazione
		NonImpostato = 54
		nessun_blocco = 55
		ProdottoOK = 56
		ProdottoBloccante = Bloccante
		ProdottoBloccanteAggirabile = 57
		Ordine = 58
		NonControllare = 59
		Testata = 60
		NoBlock = 61
		Info = 81
		Amministrativo = 62
		Contabile = 63
		No = 64
		Credito = 65
		NoBlocco = 66
		ok = 67
		Articolo = 68
		Elemento = 69
		TuttiITipi = 70
		NonPresente = 71
		Completo = 72
		Dinamico = 73
		Null = 74
		AttesaDocumento = 75
		FIDODOCUMENTO = 76
		QUANTITADISPONIBILITA = 77
		AreeDiMagazzino = 78
		Reparti = 79
	End Enum

	Public Enum ModalitaScheda
		' Visualizza is 0 and Modifica 1: a switch to Visualizza is checked with "<> 0", and ModalitaScheda = 1 means editing
		Visualizza = 0
		Modifica = 1
		''' <summary>
		''' The aliases follow the 0/1 split. Inserimento, Mobile, Consultazione, Edit_Lock,
		''' VediScheda and InterrogazioneGestionale are 1, while Lista, Lettura and ModificaQuantita
		''' are 0.
		''' </summary>
		Visualizzazione = Visualizza
		Inserimento = Modifica
		View = Visualizza
		Modify = Modifica
		Mobile = Modifica
		''' <summary>
		''' None (7), [ReadOnly] (8), viewing (9) and the other explicit numbers are neither 0 nor
		''' 1, so a = 1 test and a = 0 test both fail for them.
		''' </summary>
		None = 7
		[ReadOnly] = 8
		viewing = 9
		Consultazione = Modifica
		Interrogazione = 11
		opzioniRichiestaVisualizza = 12
		solalettura = 13
		opzioniRichiestaModifica = 14
		Update = 15
		editing = 16
		InserimentoFatturaDDT = Modifica
		GestioneMD = Modifica
		Errore = 19
		Edit = Modifica
		Lista = Visualizza
		FullEdit = Modifica
		Undefined = 23
		Edit_Lock = Modifica
		ModificaFattura = Modifica
		ModificaQuantita = Visualizza
		Lettura = Visualizza
		VediScheda = Modifica
		InterrogazioneGestionale = Modifica
	End Enum

	Public Enum TypePath
		''' <summary>
		''' Only six values exist, 0 to 5, and every later name maps to one of them, so the enum
		''' selects one of six folder categories. Generic is 0, the value of an unset TypePath.
		''' </summary>
		Generic = 0
		Temp = 1
		Images = 2
		Documenti = 3
		Report = 4
		RootPath = 5
		RootImg = Images
		Risorse_Comune = Generic
		PercorsoGenerico = Generic
		PicGenerici = Images
		GestioneReport = Report
		ImagesPath = Images
		Rep_resources_Generic = Generic
		Temporary = Temp
		FolderTemp = Temp
		PWTemp = Temp
		PathGeneric = Generic
		Percorso_Cartella_Immagini_Comune = Images
		PathGenericFolder = Generic
		CartellaTemporanei = Temp
		TempPath = Temp
		RootApp = RootPath
		Temporaneo = Temp
		Path_Temp = Temp
		PercorsoImmaginiGenerico = Images
		DIR_GENERIC_DATA = Generic
		DirectoryPWGenerico = Generic
		Img = Images
		''' <summary>
		''' GENERICO is Temp (1), not Generic (0); AbsoluteWebPath, FatturePATH and
		''' DefaultPhysicalPathTemp are Temp as well.
		''' </summary>
		GENERICO = Temp
		ImgComponent = Images
		DirectoryGenericFiles = Generic
		homeAbsolutePath = RootPath
		CartellaGenerica = Generic
		GenericPath = Generic
		PathGenericFile = Generic
		PWDesktop = Generic
		PathTemp = Temp
		DirectDownload = Generic
		AbsoluteDocumento = Documenti
		Documentale = Documenti
		Generated = Generic
		PathFileGenerici = Generic
		SoloCartellaPicture = Images
		PathTemporanei = Temp
		PathGenerico = Generic
		TemporaryFolder = Temp
		Images_GENERIC = Images
		CartellaCondivisa = Generic
		AbsoluteWebPath = Temp
		DefaultPhysicalPathTemp = Temp
		FatturePATH = Temp
		Publish = Documenti
		PhysicalAziende = Generic
		login = Generic
		DocumentiGenerati = Documenti
		pathAllegatiReport = Documenti
		DbSetting = Generic
		PathLocale = Generic
		CartellaTemp = Temp
		WhitoutFileName = Generic
		FileTemporaneoGeneric = Temp
		typeElementi = Generic
		Tmp_Generiche = Temp
		TypeDocumentale = Documenti
		PWDownload = Generic
		RIBA = Documenti
		modello = Report
		PathRelative = Generic
		PathComplete = Generic
		PWDOC = Documenti
		PathDoc = Documenti
		po_PathGenerico = Generic
		Thumb = Images
		Valori = Generic
		App = Generic
		AbsoluteDocumenti = Documenti
		Relativo = Generic
		Standard = Generic
		AreaGenerale = Generic
		PathAllegati = Documenti
		directory_download = Generic
		PWOSDocumenti = Documenti
		FileImportation = Generic
		Database = Generic
		Document = Documenti
		PercorsoI18N = Generic
		PercorsoCartellaGenerica = Generic
		RootApplicationsData = RootPath
		UTENTE = Generic
		Path_DocumentiAllegati = Documenti
		ImmaginiGenerico = Images
		HTTPErrore = Generic
		TmpServer = Temp
		GenericSaveTo = Generic
		GenericDirectory = Generic
		PathLocaleTemporanea = Temp
		AziendaleStampe = Report
		CartellaGeneric = Generic
		Generici = Generic
		download = Generic
		PathTempVolatile = Temp
		TwinPath = Generic
		NetworkPath = Generic
		ExePath = RootPath
		direttorioGenerico = Generic
		File_Temp = Temp
		GraphicsPath = Images
		Stampe = Report
		GenericTemporaryFolder = Temp
		GlobalResources = Generic
		VirtualPath = Generic
		ARCHIVIO_BASEDATI = Documenti
		PathImagesAzienda = Images
		PathStorageTemp = Temp
		PathStorageImages = Images
		PathfTemp = Temp
		ArchivioGenerico = Documenti
		Path = Generic
		Folder = Generic
		trFileTemp = Temp
		trContentImageLogoAziende = Images
		Root = RootPath
		DirectoryTemporanea = Temp
		DirectoryImmaginiGenerico = Images
		FileSystemAbsolute = Generic
		PhisicPath = Generic
		Relative = Generic
		Cartella = Generic
		Immagine = Images
		TemporaryPath = Temp
		ImagePath = Images
		PathImmaginiGeneriche = Images
		PathGenericData = Generic
		PathImmagini = Images
		DirectoryGenericTemp = Temp
		DirectoryGenericResources = Generic
		Graphics = Images
		Cartella_GENERIC = Generic
		OutPut = Generic
		GenericFile = Generic
		GenericImage = Images
		PathFisicoGenerico = Generic
		PathFisicoImmagini = Images
		Cliente = Generic
		SpecificClient = Generic
		DirectoryTemp = Temp
		CartellaAllegato = Documenti
		WEBROOT = Generic
		Socket = Generic
		GoogleDrive = Generic
		ImmaginiDocumenti = Images
		Physical = Generic
		pathImageAziendaReport = Images
		DOCUMENTALE_GENERIC = Documenti
	End Enum

	Public Enum TipoDDT
		Nessuno = 0
		DDTDiLavoroEsterno = 1
		Vendita = 2
		DDTFornitore = 3
		TrasportoVerticale = 4
		DDTTrasporto = 5
		Fornitore = 6
		DDT_ENTE = 7
		DDTVendita = 8
		Lavorazione = 9
		AltroDocumento = 10
		Generico = 11
		DDTAcquisto = 12
		Acquisto = 13
		Ingresso = 14
		VenditaTestata = 15
		NonDefinito = 16
		Trasferimento = 17
		DocumentoFornitore = 18
		Carico = 19
		Standard = 20
		DDT = 21
		DDT_estero_vendita = 22
		DDT_Acquisto = 23
		DDTNessuno = 24
		''' <summary>
		''' Cliente and DDTTrasferimento equal Trasferimento (17), Vettura equals Lavorazione (9),
		''' and Vuoto and RigaLibera equal Nessuno (0), which is also the unset value.
		''' </summary>
		Cliente = Trasferimento
		Vettura = Lavorazione
		Vuoto = Nessuno
		Conto_Deposito = 28
		Normale = 29
		Trasporto = 30
		NONE = 31
		DDTPerVendita = 32
		VenditaPack = 33
		''' <summary>
		''' Di_Vendita refers forward to FATTURATRASPORTO (36), not to Vendita (2) or DDTVendita
		''' (8).
		''' </summary>
		Di_Vendita = FATTURATRASPORTO
		DDTTrasferimento = Trasferimento
		FATTURATRASPORTO = 36
		RigaLibera = Nessuno
	End Enum

	Public Enum TipoFattura
		''' <summary>
		''' NonDefinita is 0, the unset value. Nessuna, Nessuno, NonDefinito, None and
		''' NessunaFattura are the separate numbers 1, 2, 4, 33 and 39, so a test against one of
		''' them does not match the others.
		''' </summary>
		NonDefinita = 0
		Nessuna = 1
		Nessuno = 2
		Immediata = 3
		NonDefinito = 4
		Fattura = 5
		FISC_LORDO = 6
		Vendita = 7
		Fornitore = 8
		FatturaVendita = 9
		NotadiAccredito = 10
		Acquisto = 11
		FatturaFornitore = 12
		NotadiVendita = 13
		Carico = 14
		FATTURA_VENDITA = 15
		FatturaAcquisto = 16
		NotaAccredito = 17
		Standard = 18
		FatturaImmediata = 19
		''' <summary>
		''' Attiva refers forward to DaProgrammare (34) and Passiva to Acquisto (11); Cliente is
		''' FatturaLavorazione (30) and Nota is NotaCredito (31), which differs from NotaAccredito
		''' (17).
		''' </summary>
		Attiva = DaProgrammare
		Passiva = Acquisto
		Generico = 22
		NotaAccreditoVendita = 23
		FatturaNessuna = 24
		Proforma = 25
		Cliente = FatturaLavorazione
		Nota = NotaCredito
		Vuoto = Nessuno
		PassivaFornitore = 29
		FatturaLavorazione = 30
		NotaCredito = 31
		Normale = 32
		None = 33
		DaProgrammare = 34
		TUTTI = 35
		FATTURA_ACQUISTO = 36
		NOTA_CREDITO_VENDITA = 37
		FatturaInterna = 38
		NessunaFattura = 39
	End Enum

	Public Enum TipologiaCampo
		Numero = 1
		CampoPkBindinkey = 8
		[Boolean] = 11
		Data = 12
		Numerico = 13
		Stringa = 15
		DropDownList = 17
		Importo = 20
		NumericoDecimale = 21
		CheckBox = 22
		URL = 23
		''' <summary>
		''' ElencoTabella, Utenti, Custom and Enumerativo refer forward to 49, 50, 51 and 48. The
		''' later Campo*, Logico, Intero, Memo and similar names alias the base kinds; for example
		''' Memo and CampoTextAreaMultiriga are StrMultiLine (52).
		''' </summary>
		ElencoTabella = RicercaSingola
		Lista = 26
		''' <summary>
		''' Numeric (27), Numerico (13), Numerico2 (29), Numero (1) and [Integer] (46) are five
		''' different values; Intero and CampoIntero alias only [Integer].
		''' </summary>
		Numeric = 27
		Numerico2 = 29
		ComboBox = 30
		Valuta = 31
		Telefono = 32
		Email = 33
		Wiki = 34
		CodFiscale = 35
		PartitaIVA = 36
		Autonumber = 37
		OLE = 40
		OleWEB = 41
		Ora = 42
		Custom = RicercaMixed
		Utenti = RicercaMultipla
		Enumerativo = SceltaMultipla
		[Integer] = 46
		[Decimal] = 47
		SceltaMultipla = 48
		RicercaSingola = 49
		RicercaMultipla = 50
		RicercaMixed = 51
		StrMultiLine = 52
		Val = 53
		ID = 54
		Frecce = 55
		DropMulti = 56
		ValMulti = 57
		CodMulti = 58
		CampoMulti = 59
		CampoTextAreaMultiriga = StrMultiLine
		CampoBoolean = [Boolean]
		CampoStringa = Stringa
		CampoIntero = [Integer]
		CampoDecimale = [Decimal]
		CampoPopUpRicerca = RicercaSingola
		CampoMultiPopUpRicerca = RicercaMultipla
		CampoData = Data
		CampoList = SceltaMultipla
		Logico = [Boolean]
		Booleano = [Boolean]
		Decimale = [Decimal]
		Intero = [Integer]
		Testo = Stringa
		PopMulti = RicercaMultipla
		PopMix = RicercaMixed
		Memo = StrMultiLine
	End Enum

	Public Enum StatoApprovazioneDoc
		''' <summary>
		''' The first four members have no initializer, so they count up from 0: NonDefinito 0,
		''' InAttesa 1, Approvato 2, NonApprovato 3. Errore is set explicitly to -1, and every name
		''' after it aliases one of the first four.
		''' </summary>
		NonDefinito
		InAttesa
		Approvato
		NonApprovato
		Errore = -1
		NonRichiesto = NonDefinito
		NonInApprovazione = NonDefinito
		Vuoto = NonDefinito
		NormaleConfermata = NonDefinito
		DaApprovare = InAttesa
		ApprInAttesa = InAttesa
		ApprovazioneInAttesa = InAttesa
		InApprovazione = InAttesa
		InAttesaApprovazione = InAttesa
		NormaleDaConfermare = InAttesa
		Approvata = Approvato
		ApprApprovato = Approvato
		Rifiutata = NonApprovato
		RIFIUTATO = NonApprovato
		ApprNonApprovato = NonApprovato
	End Enum

	Public Enum BooleanFilter
		''' <summary>
		''' Tutti is 0, the unset value. SoloVero and BoolTrue alias SI (1), but Vero (7), TrueVal
		''' (18), SoloVeri (19), [True] (20) and TrueFilter (23) are separate values, as are NO (8),
		''' Falso (13) and FalseFilter (24).
		''' </summary>
		Tutti = 0
		SI = 1
		SI_Filtro = 2
		NO_Filtro = 3
		FiltroPositivo = 4
		NoValue = 5
		Indifferente = 6
		Vero = 7
		NO = 8
		SoloVero = SI
		FiltroNegativo = 10
		BoolTrue = SI
		None = 12
		Falso = 13
		Y = 14
		Null = 15
		notdefined = 16
		BooleanNoFilter = 17
		TrueVal = 18
		SoloVeri = 19
		[True] = 20
		Both = 21
		Escludi = 22
		TrueFilter = 23
		FalseFilter = 24
		NoFilter = 25
	End Enum

	Public Enum DBType
		''' <summary>
		''' MySQL is 0, so an unset DBType means MySQL, and UnDefined is -1. The later names alias
		''' only MySQL or SQLServer, so Sql2000, Sql2007 and MSSQL all equal SQLServer (1).
		''' </summary>
		MySQL = 0
		SQLServer = 1
		Oracle = 2
		DB2 = 3
		SQLite = 4
		UnDefined = -1
		MSSQL = SQLServer
		MySqlServer = MySQL
		Sql2000 = SQLServer
		Sql2007 = SQLServer
		SQLServerNet = SQLServer
		MSQL = SQLServer
	End Enum

	Public Enum Periodo
		Nessuno = 0
		''' <summary>
		''' From Mensile to Annuale the value equals the number of months in the period, e.g.
		''' Trimestrale 3 and Semestrale 6, so 5 and 7 to 11 have no name. From Settimanale (13) on,
		''' the numbers simply follow 12 and no longer count months.
		''' </summary>
		Mensile = 1
		Bimestrale = 2
		Trimestrale = 3
		Quadrimestrale = 4
		Semestrale = 6
		Annuale = 12
		Settimanale = 13
		Decadale = 14
		Anno = 15
		Giornaliera = 16
	End Enum

	Public Enum LogLevel
		''' <summary>
		''' Warning is 0 and so the unset level. Every member has its own number, so [Error],
		''' Errore, Errori, Err, Error_I and Errors are six different values, and a comparison
		''' against one does not match the others.
		''' </summary>
		Warning = 0
		[Error] = 1
		Errore = 2
		Errori = 3
		DESCRIPTION = 4
		DEBUG = 5
		E = 6
		Warn = 7
		NoDebug = 8
		LogMinimo = 9
		Err = 10
		Trace_Informative = 11
		Normal = 12
		ExtendedDebug = 13
		Info = 14
		Error_I = 15
		Errors = 16
		LivelloLogDebug = 17
		DebugInfo = 18
		LOG = 19
		SQL = 20
		Verbose = 21
		ErroreGrave = 22
		FileOnly = 23
		TraceError = 24
		LogLowLevelErrors = 25
		Exception = 26
		Core = 27
	End Enum

	Public Enum DatePart
		''' <summary>
		''' Month refers forward to MESE (8) and Year to Anno (7); Minute, Second and Day alias
		''' Minuto 4, Secondo 2 and Giorno 1. No member is 0, and 5, 6, 14 and 15 have no name.
		''' </summary>
		Month = MESE
		Giorno = 1
		Secondo = 2
		Ora = 3
		Minuto = 4
		Year = Anno
		Minute = Minuto
		Anno = 7
		MESE = 8
		Settimana = 9
		Semestre = 10
		Quadrimestre = 11
		Bimestre = 12
		Trimestre = 13
		Second = Secondo
		Day = Giorno
		No_Period = 16
	End Enum

	Public Enum ProvenienzaChiusura
		''' <summary>
		''' ChiusuraForzata is 0, so a closing origin that is never assigned reads as
		''' ChiusuraForzata.
		''' </summary>
		ChiusuraForzata = 0
		ChiusuraNormale = 1
		ch_ChiudiApplicazioniAlRipristinoConnessione = 2
	End Enum

	Public Enum StatoConfermaPrezzo
		''' <summary>
		''' PrezzoConfermato (0) and Confermato (1) are distinct values, and an unset field holds 0,
		''' i.e. PrezzoConfermato.
		''' </summary>
		PrezzoConfermato = 0
		Confermato = 1
		Valido = 2
		DaConfermare = 3
		ConfermatoNonDefinitivo = 4
		NonConfermato = 5
		Bozza = 6
		NonImpostata = 7
		SenzaPrezzo = 8
		ConfermatoFisso = 9
	End Enum

	Public Enum TipoRiportoNota
		''' <summary>
		''' Nessuno is 0. Non_Riportare (8) and NonRiportare (9) are separate values, like No (2)
		''' and Mai (12), so each test matches one spelling only.
		''' </summary>
		Nessuno = 0
		Incondizionatamente = 1
		No = 2
		Si = 3
		Riporta = 4
		SuTutti = 5
		Tutti = 6
		Sempre = 7
		Non_Riportare = 8
		NonRiportare = 9
		NonStampabile = 10
		Così = 11
		Mai = 12
		Riportata = 13
	End Enum

	Public Enum DateColType
		''' <summary>
		''' Four values exist: [Integer] 0, NotSet 2, DateTime 3 and Time 6; every other name
		''' aliases [Integer] or DateTime. An unset DateColType is therefore [Integer], and NotSet
		''' has to be assigned explicitly.
		''' </summary>
		[Integer] = 0
		NotSet = 2
		DateTime = 3
		Time = 6
		IntLike = [Integer]
		PWDate = [Integer]
		Int = [Integer]
		AnnoMeseGiorno = [Integer]
		Numeric = [Integer]
		yyyymmdd = [Integer]
		[Date] = [Integer]
		SmallDateFormat = DateTime
		ColonnaData = DateTime
		Column = DateTime
		DateTimeCol = DateTime
		ColumnDateTime = DateTime
		DateCol = DateTime
	End Enum

	Public Enum StatoConfermaCosti
		''' <summary>
		''' NonConfermato (1) and NON_CONFERMATO (5) are different values.
		''' </summary>
		Nessuno = 0
		NonConfermato = 1
		ConfermatoAttuale = 2
		ConfermatoFuturo = 3
		ConfermatoEntrambi = 4
		NON_CONFERMATO = 5
		Parzialmente = 6
	End Enum

	Public Enum jobResultLevel
		''' <summary>
		''' Warning is 0, so a jobResultInfo whose Livello is never set reports Warning; [Error] (2)
		''' and errore (4) are separate levels.
		''' </summary>
		Warning = 0
		ErrorNotify = 1
		[Error] = 2
		info = 3
		errore = 4
		ClassiFissate = 5
		Admin = 6
	End Enum

	Public Enum TipologiaLogin
		''' <summary>
		''' LoginSSO is 0 and SINGLE_SIGN_ON is 9, two different values; a new StrutturaLogin's
		''' TipoLogin holds LoginSSO until assigned.
		''' </summary>
		LoginSSO = 0
		USER_PWD = 1
		Mobile = 2
		DefaultGruppoAziende = 3
		AltreApp = 4
		LoginUserPass = 5
		LoginByPass = 6
		VS = 7
		AndroidClient = 8
		SINGLE_SIGN_ON = 9
		USER_PWD_NO_CHECK = 10
	End Enum

	Public Enum TipoRiga
		''' <summary>
		''' The first five members take their numbers from TipoRigaCicloAttivo: Descrizione 4,
		''' Classificatore 1, ClassificatoreLibero 5, SoloVal 2 and SoloValLib 3. GetSQLString is
		''' also 5, so a value of 5 matches both it and ClassificatoreLibero. VoceDiSpesa here is
		''' 10, not TipoRigaCicloAttivo.VoceDiSpesa (2).
		''' </summary>
		Descrizione = TipoRigaCicloAttivo.Commento
		Classificatore = TipoRigaCicloAttivo.Prodotto
		ClassificatoreLibero = TipoRigaCicloAttivo.ValoreConClassificazioneLibera
		SoloVal = TipoRigaCicloAttivo.VoceDiSpesa
		SoloValLib = TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera
		GetSQLString = 5
		Normale = 6
		Inserito_da_altra_gestione = 7
		Flag_Cons_Fatt = 8
		Flag_Ord_Cons_Fatt = 9
		VoceDiSpesa = 10
		Articolo = 11
		Piede = 12
		RowHeader = 13
	End Enum

	Public Enum jobResultType
		''' <summary>
		''' Err (0) and [Error] (3) are different, as are ok (6) and OKresult (4); Err is also the
		''' starting Tipo of a new jobResultInfo.
		''' </summary>
		Err = 0
		Warning = 1
		Info = 2
		[Error] = 3
		OKresult = 4
		KOresult = 5
		ok = 6
	End Enum

	Public Enum OrdinamentoSQL
		''' <summary>
		''' ASC (0) and Ascendente (1), like DESC (2) and Discendente (3), are separate values, so a
		''' check for ASC does not match Ascendente.
		''' </summary>
		ASC = 0
		Ascendente = 1
		DESC = 2
		Discendente = 3
		Nessuno = 4
		DataOraInvioDESC = 5
		[Nothing] = 6
	End Enum

	Public Enum DBSelection
		''' <summary>
		''' Azienda is 0, the unset value; Sistema (6) and DBSys (2) are different values.
		''' </summary>
		Azienda = 0
		DBData = 1
		DBSys = 2
		DBArchivio = 3
		DBData2 = 4
		DBGlobal = 5
		Sistema = 6
	End Enum

	Public Enum VettoreCalcolato
		''' <summary>
		''' No is 0 and the unset value, while Nessuno is 3 and Si is 6.
		''' </summary>
		No = 0
		Manuale = 1
		Calcolato = 2
		Nessuno = 3
		DaTestataOrdVendita = 4
		ELEMENTODIVERSODAZERO = 5
		Si = 6
		NonCalcolato = 7
		NonDisponibile = 8
		StessoOrdineDiVendita = 9
		DaTestataAllest = 10
	End Enum

	Public Enum StatoSemaforo
		''' <summary>
		''' Libero is 0, so an unset semaphore state reads as Libero.
		''' </summary>
		Libero = 0
		OccupatoDaImportazioni = 1
		OccupatoDaUtenteCorrente = 2
		OccupatoDaAltroUtente = 3
	End Enum

	Public Enum Trimestre
		''' <summary>
		''' Primo to Quarto count from 0, so quarter n has value n - 1; Terzo, for example, is 2.
		''' </summary>
		Primo = 0
		Secondo = 1
		Terzo = 2
		Quarto = 3
		IV = 4
	End Enum

	Public Enum jobsState
		''' <summary>
		''' The base values are 0 to 4, 6 and 7, with none at 5; InElaborazione, InCoda, InErrore,
		''' SemaforoOccupato, FineLavoro and NonTrovato alias them, e.g. NonTrovato is nondefinito
		''' (6).
		''' </summary>
		inAttesa = 0
		inCorso = 1
		Completato = 2
		Errore = 3
		Locked = 4
		nondefinito = 6
		startStopLettura = 7
		InElaborazione = inCorso
		InCoda = inAttesa
		InErrore = Errore
		SemaforoOccupato = Locked
		FineLavoro = Completato
		NonTrovato = nondefinito
	End Enum

	Public Enum OrigineBlocco
		Nessuna = 0
		Manuale = 1
		NonImpostata = 2
		ClienteDocumento = 3
		ManBloccoPersonalizzato = 4
		DaUtente = 5
		OrdineManuale = 6
	End Enum

	Public Enum TipoGiust
		''' <summary>
		''' Assenze is 0, so an unset value is Assenze rather than Nessuno (3).
		''' </summary>
		Assenze = 0
		Straordinari = 1
		Altro = 2
		Nessuno = 3
	End Enum

	Public Enum TipologiaUtente
		''' <summary>
		''' UtenteFinale is 0 and is what a new StrutturaLogin's TipoUtente holds; Utente (9) is a
		''' separate value.
		''' </summary>
		UtenteFinale = 0
		Esterno = 1
		Normale = 2
		Admin = 3
		se_UtenteConnessioneDB = 4
		EditorAmministratore = 5
		Pegasoweb = 6
		Pegasoweb_Esterno = 7
		Pegaso = 8
		Utente = 9
		Operatore = 10
		Interno = 11
		Sistema = 12
	End Enum

	Public Enum DateRoundDir
		''' <summary>
		''' Bef is 0 and None is 3, so an unset direction is Bef; Per_eccesso, Up, Per_difetto and
		''' Down are four distinct values.
		''' </summary>
		Bef = 0
		Aft = 1
		Near = 2
		None = 3
		Per_eccesso = 4
		Per_difetto = 5
		AutoNearest = 6
		Up = 7
		Down = 8
	End Enum

	Public Enum filtraMobile
		tutti = 0
		mobile = 1
		pwnet = 2
		mostraNononMobile = 3
	End Enum

	Public Enum AESKeySize
		''' <summary>
		''' AES256 has the value 0, not 256, so the enum number does not give a key length.
		''' </summary>
		AES256 = 0
	End Enum

	Public Enum Semestre
		''' <summary>
		''' Secondo is 0 and Primo is 1, so an unset Semestre reads as Secondo.
		''' </summary>
		Secondo = 0
		Primo = 1
	End Enum

	' The labels' reference kinds (PWKernel FunzioniEtichette.TipoRiferimento) that tiporigariferimento carries.
	Public Enum TipoRigaDocumento
		''' <summary>
		''' The numbers are not in declaration order and skip 4 and 7: FATTURA 1, PRODUZIONE 2, DDT
		''' 3, NOTACREDITO 5, ORDINE 6, MOVIMENTO 8. No member is 0.
		''' </summary>
		DDT = 3
		FATTURA = 1
		NOTACREDITO = 5
		ORDINE = 6
		PRODUZIONE = 2
		MOVIMENTO = 8
	End Enum

	Public Enum DirezioneOrizzontale
		destra = 0
		Sinistra = 1
	End Enum

	Public Enum CryptMode
		''' <summary>
		''' Crypt is 0, the value of an unset CryptMode.
		''' </summary>
		Crypt = 0
		Mask = 1
	End Enum

	Public Enum DirezioneVerticale
		Sopra = 0
		Destra = 1
	End Enum

	Public Enum LengthVal
		''' <summary>
		''' Clear aliases [Char] (0); Bytes is 2, and no member has the value 1.
		''' </summary>
		[Char] = 0
		Bytes = 2
		Clear = [Char]
	End Enum

	Public Enum StatoRecord
		''' <summary>
		''' sr_modificato is 0, so an unset StatoRecord reads as modified, not as sr_originale (1).
		''' </summary>
		sr_modificato = 0
		sr_originale = 1
		sr_cancellato = 2
	End Enum

	Public Enum TipoRichiesta
		''' <summary>
		''' Commessa and Interna refer forward to PerCommessa (6); no member has the value 1 or 3.
		''' </summary>
		PerProduzione = 0
		Commessa = PerCommessa
		CaricoAnticipo = 2
		Interna = PerCommessa
		PerVendita = 4
		PerContoLavoro = 5
		PerCommessa = 6
	End Enum

	Public Enum AppType
		Browser = 0
	End Enum

	Public Enum TipoRigaCicloPassivo
		DDT = 0
		''' <summary>
		''' Omaggio is 1 here, while TipoRigaCicloAttivo.Omaggio is 10, so the two enums don't
		''' convert into each other by number.
		''' </summary>
		Omaggio = 1
	End Enum

	Public Enum TipoMessaggioIstantaneo
		Informazione = 0
		Chiusura = 1
	End Enum

	Public Enum AvanzamentoProdotto
		''' <summary>
		''' AvanzamentoProdotto, TypeDictionary, DBOperationResult, RitornoSetFlag,
		''' TipoVisualizzazione, TipoApprovigionamentoProdotto and LivelloParamFunz each name only
		''' the value 0. An unset variable of any of them therefore equals that member, and any
		''' other number assigned to it has no name.
		''' </summary>
		DaFare = 0
	End Enum

	Public Enum TypeDictionary
		APPLICATION = 0
	End Enum

	Public Enum DBOperationResult
		DBOK = 0
	End Enum

	Public Enum RitornoSetFlag
		AggiornamentoEseguito = 0
	End Enum

	Public Enum TipoVisualizzazione
		SoloFunzioni = 0
	End Enum

	Public Enum TipoApprovigionamentoProdotto
		Acquistato = 0
	End Enum

	Public Enum LivelloParamFunz
		Base = 0
	End Enum

	Public Enum GETDDTTR_TipoRiga
		''' <summary>
		''' Mirrors the first five TipoRiga members with the same TipoRigaCicloAttivo values, so
		''' GETDDTTR_TipoRiga.SoloValore and TipoRiga.SoloVal both hold 2 and converting by number
		''' maps each onto its counterpart.
		''' </summary>
		Descrizione = TipoRigaCicloAttivo.Commento
		Classificazione = TipoRigaCicloAttivo.Prodotto
		ClassificazioneLibera = TipoRigaCicloAttivo.ValoreConClassificazioneLibera
		SoloValore = TipoRigaCicloAttivo.VoceDiSpesa
		SoloValoreLibero = TipoRigaCicloAttivo.SoloValoreConClassificazioneLibera
	End Enum

	Public Enum OrderPrioritaScadenza
		''' <summary>
		''' PIU_PRIORITA is 0 and therefore the unset value.
		''' </summary>
		PIU_PRIORITA = 0
		MENO_PRIORITA = 1
	End Enum

	Public Enum TipoStatoEstratto
		''' <summary>
		''' BLOCCATA is 0, so an unset TipoStatoEstratto reads as BLOCCATA.
		''' </summary>
		BLOCCATA = 0
		NON_GESTITA = 1
		URGENTE = 2
		WARNING = 3
	End Enum

End Class
