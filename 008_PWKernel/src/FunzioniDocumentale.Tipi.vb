' Declares the shared data shapes of the document-management functions. Enumerations cover storage
' location, sending and printing state, publication scope and authorisation level, and value-type
' records cover document groups, scan sessions, labels, search filters and extra-field setup. Many
' enumerations give several names to one number, so code and stored integers can use any alias and
' still compare equal. Structures are copied on assignment and start with every field at its
' default, which for an enumeration field is the member whose value is 0. The nested filter class
' is filled in one pass by its constructor from an HttpRequest: blank text becomes Nothing, and a
' date bound is kept only when TelnoVan.TelnoVan.IsIntDate accepts it.
Imports System.Data.OleDb
Imports TelnoVan
Imports System.IO

Imports Ionic.Zip
Imports TelnoVan.TelnoVan

Imports System.Drawing.Imaging
Imports System.Text.Encoding
Imports System.Security.Cryptography
Imports System.Net
Imports PWKernel.FunzioniAziende

Partial Public Class FunzioniDocumentale

    ''' <summary>
    ''' Three-way setting read through the Cfg fields of TipoGruppoDoc; because Opzionale is 0, a
    ''' freshly created TipoGruppoDoc treats every such field as Opzionale until it is set
    ''' otherwise.
    ''' </summary>
    Enum GestioneInformazioni
        Opzionale = 0
        Obbligatorio = 1
        NonGestire = 2
    End Enum

    ''' <summary>
    ''' Visibility scope of a document; a Pubblicazione field left unset holds 0, which reads as
    ''' NonSpecificata or its alias NessunFiltro.
    ''' </summary>
    Enum Pubblicazione
        NonSpecificata = 0
        Interna = 1
        Pubblica = 2
        ''' <summary>
        ''' Aliases only: NessunFiltro is 0, and ClientiFornitori and PortalePubblico are both 2, so
        ''' a test such as value = Pubblicazione.PortalePubblico also matches Pubblica and
        ''' ClientiFornitori. Enum.ToString on a value that has several names returns one of them
        ''' with no defined choice, so store and compare the number, not the text.
        ''' </summary>
        NessunFiltro = NonSpecificata : ClientiFornitori = Pubblica : PortalePubblico = Pubblica
    End Enum

    ''' <summary>
    ''' Has a single member, so an unset ElementoAssociato, which is 0, already means Prodotto.
    ''' </summary>
    Enum Spool_ElementoAssociato
        Prodotto = 0
    End Enum
    ''' <summary>
    ''' Chooses between importing one file or a whole folder; 0, the default, is File.
    ''' </summary>
    Enum Spool_TipoImport
        File = 0
        Folder = 1
    End Enum
    ''' <summary>
    ''' One spool setup, tying a folder and a state to a document type and an associated element; on
    ''' a new record SovrascriviFile is False and TipoImport is File.
    ''' </summary>
    Structure Spool_Configurazione
        Dim Ditta As String
        Dim Stato As String
        Dim Chiave As Integer
        Dim Cartella As String
        Dim TipoDocumento As String
        Dim ElementoAssociato As Spool_ElementoAssociato
        Dim CarattereTerminazione As String
        Dim TipoImport As Spool_TipoImport
        Dim SovrascriviFile As Boolean
    End Structure

    ''' <summary>
    ''' Authorisation level. Inserimento shares the value 1 with Gestione, and doc_fatturevendita
    ''' shares 0 with Visualizzazione, so once stored as numbers those names cannot be told apart.
    ''' </summary>
    Enum TipoAutorizzazioneDoc
        Visualizzazione = 0
        Gestione = 1
        Tutto = 2
        Inserimento = Gestione
        doc_fatturevendita = Visualizzazione
    End Enum

    ''' <summary>
    ''' One download record; DataDownload is a Date, unlike the Integer date fields of the scan
    ''' structures, and it holds the Date default (1/1/0001) until assigned.
    ''' </summary>
    Structure TraceDownload
        Dim Chiave As Integer
        Dim CodiceDocumento As Integer
        Dim DataDownload As Date
        Dim Utente As String
    End Structure
    ''' <summary>
    ''' Outcome of one submission for substitute archiving, kept with the document key, the token
    ''' returned and any error code and text.
    ''' </summary>
    Structure ArchiviazioneSostitutiva
        Dim Chiave As Integer
        Dim CodiceDocumento As Integer
        Dim Token As String
        Dim ErrorCode As String
        Dim ErrorDescription As String
        ''' <summary>
        ''' Holds the numeric HttpStatusCode; a new record has 0 here, and 0 matches no named status
        ''' code, so check it before turning it into text.
        ''' </summary>
        Dim HTTPStatus As HttpStatusCode
        Dim DataOraInvio As Date
        ''' <summary>
        ''' Archiviato stays False and DataOraArchivio stays at the Date default until an archiving
        ''' result is written into the record.
        ''' </summary>
        Dim Archiviato As Boolean
        Dim DataOraArchivio As Date
    End Structure

    ''' <summary>
    ''' Authorisation profile: DocVisual and DocGest hold document types as text, while VisualAll
    ''' and GestAll are separate Boolean flags that default to False.
    ''' </summary>
    Structure AutorizzazioneDoc
        Dim Chiave As Integer
        Dim Descrizione As String
        Dim DocVisual As String
        Dim DocGest As String
        Dim VisualAll As Boolean
        Dim GestAll As Boolean
    End Structure
    ''' <summary>
    ''' Links a profile, through ChiaveAutoriz, to a user or a group; both are plain strings, and
    ''' the structure requires neither.
    ''' </summary>
    Structure AccessoAutorizzazioneDoc
        Dim Chiave As Integer
        Dim ChiaveAutoriz As Integer
        Dim Utente As String
        Dim Gruppo As String
    End Structure
    ''' <summary>
    ''' Substitute-archiving type: maps a text code to a TipoDocBeldezo category;
    ''' GiorniArchiviazione is a String, so it must be converted before any arithmetic on it.
    ''' </summary>
    Structure TipoArchSost
        Dim Codice As String
        Dim Descrizione As String
        Dim TipoDoc As TipoDocBeldezo
        Dim GiorniArchiviazione As String
    End Structure
    Structure AnagGruppoDoc
        Dim Codice As String
        Dim Descrizione As String
    End Structure
    ''' <summary>
    ''' Settings of one document type inside a group, read by several features at once: mail model,
    ''' approval users and type, encryption, archiving types, publication and which descriptive
    ''' fields are asked for.
    ''' </summary>
    Structure TipoGruppoDoc
        Dim Codice As String
        Dim Descrizione As String
        Dim ModelloMail As String
        Dim Comunicazione As Boolean
        Dim AssociazioneInPegaso As Boolean
        Dim AliasDoc As String
        Dim GestioneEsclusiva As Boolean
        Dim UtentiAmministrativi As String
        Dim RichiestaApprovazione As Boolean
        Dim UtenteApprovazione As String
        Dim UtentiCoinvolti As String
        Dim UsaCdC As Boolean
        Dim ArgomentoDefault As String
        Dim TipoApprovazione As String
        Dim TipoArchSost As String
        Dim TipoDocAllegatoArchSost As String
        Dim Cripta As Boolean
        ''' <summary>
        ''' Each of the seven Cfg fields says whether the matching document attribute is optional,
        ''' required or not handled; unset, each one is Opzionale (0).
        ''' </summary>
        Dim CfgNumero As GestioneInformazioni
        Dim CfgDescrizione As GestioneInformazioni
        Dim CfgProtocollo As GestioneInformazioni
        Dim CfgIntestatario As GestioneInformazioni
        Dim CfgProdotto As GestioneInformazioni
        Dim CfgDocLegato As GestioneInformazioni
        Dim CfgFascicolo As GestioneInformazioni
        ''' <summary>
        ''' The field has the same name as its enumeration type; the As clause names the enum
        ''' FunzioniDocumentale.Pubblicazione, and an unset value is NonSpecificata.
        ''' </summary>
        Dim Pubblicazione As Pubblicazione
    End Structure
    ''' <summary>
    ''' Three-level grouping of documents, each level with a code and a description; ListaTipiDoc
    ''' keeps the related document types as one string.
    ''' </summary>
    Structure GruppoDoc
        Dim Chiave As Integer
        Dim Gruppo1 As String
        Dim Gruppo2 As String
        Dim Gruppo3 As String
        Dim DescGruppo1 As String
        Dim DescGruppo2 As String
        Dim DescGruppo3 As String
        Dim ListaTipiDoc As String
    End Structure
    ''' <summary>
    ''' Where a document's file is kept. Only Assoluto to PWArchivio (0 to 4), Nessuno (-1),
    ''' TipoWebService (6) and Link (7) carry their own numbers; every other member is an alias of
    ''' one of these, and no member has the value 5.
    ''' </summary>
    Enum TipoPercorso
        Assoluto = 0
        Relativo = 1
        Arxivar = 2
        Database = 3
        PWArchivio = 4
        ''' <summary>
        ''' Synonyms: Absolute, FileSystem, File, Locale and PercorsoAssolutoConNome are all 0, but
        ''' fs is Relativo (1), not Assoluto.
        ''' </summary>
        Absolute = Assoluto : PercorsoAssolutoConNome = Assoluto : FileSystem = Assoluto : fs = Relativo : File = Assoluto : Locale = Assoluto : Relative = Relativo : PercorsoRelativo = Relativo : PercorsoRelativoConNome = Relativo
        ''' <summary>
        ''' All the PW names here resolve to PWArchivio (4), while DBase, db and CondivisoDB resolve
        ''' to Database (3).
        ''' </summary>
        DBase = Database : db = Database : CondivisoDB = Database : PWDB = PWArchivio : PWDBImmagini = PWArchivio : PWDBMedia = PWArchivio : BaseDatiPWArchivio = PWArchivio : CondivisoDBArchivio = PWArchivio : PWDMS = PWArchivio : PWDocArea = PWArchivio
        CondivisoNoDB = Assoluto : PercorsoRitornato = Relativo : DirectoriesPath = PWArchivio
        ''' <summary>
        ''' Aliases chain: Tempo refers to Temp, which refers to Database, so Tempo is 3. A Select
        ''' Case on TipoPercorso reaches Database, Temp, Tempo and Generic through one Case for 3; a
        ''' separate later Case for an alias would never be reached.
        ''' </summary>
        Nessuno = -1 : Temp = Database : Tempo = Temp : TipoWebService = 6 : Link = 7
        Generic = Database : PWStandard = PWArchivio
    End Enum
    ''' <summary>
    ''' Fixed category numbers 0 to 14; Nessuno (0) is what TipoArchSost.TipoDoc and
    ''' ConfigPAggDoc.Categoria hold until they are set.
    ''' </summary>
    Enum TipoDocBeldezo
        Nessuno = 0
        LibroContabile = 1
        FatturaFornitore = 2
        FatturaCliente = 3
        DDTAttivi = 4
        DDTPassivi = 5
        Corrispondenza = 6
        Assicurativi = 7
        Dichiarativi = 8
        Amministrativi = 9
        LibroUnicoLavoro = 10
        Ordini = 11
        NoteSpese = 12
        Contratti = 13
        RegistroProtocollo = 14
    End Enum
    ''' <summary>
    ''' Sending state of a document. Each AltraVersione member is its base state plus 3, so
    ''' InAreaTransito 2 pairs with InAreaTransitoAltraVersione 5 and Inviato 4 with
    ''' InviatoAltraVersione 7.
    ''' </summary>
    Enum StatoInvioDocumento
        NonInviato = 1
        InAreaTransito = 2
        InCodaInvio = 3
        Inviato = 4
        InAreaTransitoAltraVersione = 5
        InCodaInvioAltraVersione = 6
        InviatoAltraVersione = 7
        ''' <summary>
        ''' Eliminato is 0 rather than NonInviato, so an unset state variable reads as Eliminato;
        ''' NonSpedito, Non_Inviato and NonInviabile are all 1 and cannot be told apart from
        ''' NonInviato.
        ''' </summary>
        Eliminato = 0 : NonSpedito = NonInviato : Non_Inviato = NonInviato : NonInviabile = NonInviato : AreaTransito = InAreaTransito : InAreaDiTransito = InAreaTransito : CodaInvio = InCodaInvio : InCodaDiInvio = InCodaInvio : InviatoTransitato = Inviato
        InVersione = InAreaTransitoAltraVersione : InAreaDiTransitoVersione = InAreaTransitoAltraVersione : CodaInvioVersione = InCodaInvioAltraVersione : InCodaDiInvioVersione = InCodaInvioAltraVersione : InviatoVersione = InviatoAltraVersione
        ''' <summary>
        ''' One more alias of the value 5; VB member names ignore case, so no other member may
        ''' differ from it by case alone.
        ''' </summary>
        Inareatransitoversione = InAreaTransitoAltraVersione
    End Enum
    ''' <summary>
    ''' Print state; NessunDocumento is an alias of 0, which is also the default.
    ''' </summary>
    Enum StatoStampaDocumento
        NonStampato = 0
        DocumentoPegaso = 1
        DocFirmato_DocConferma = 2
        NessunDocumento = NonStampato
    End Enum
    ''' <summary>
    ''' No explicit values, so Uploaded is 0, NotUploaded 1 and ErrorUploading 2; an unassigned
    ''' UploadErrors therefore reads as Uploaded.
    ''' </summary>
    Enum UploadErrors
        Uploaded
        NotUploaded
        ErrorUploading
    End Enum
    ''' <summary>
    ''' Implicit values Corretto 0, Parziale 1 and Errato 2; an unassigned ControlloFile therefore
    ''' reads as Corretto.
    ''' </summary>
    Enum ControlloFile
        Corretto
        Parziale
        Errato
    End Enum

    ''' <summary>
    ''' Descriptive data gathered for one scanned document; DataDocumento and DataProtocollo are
    ''' Integers, not Date values, and Importo is Decimal so amounts are kept exactly.
    ''' </summary>
    Structure InfoScannedDocument
        Dim TipoRiferimento As String
        Dim DescrizioneTipoRiferimento As String
        Dim Riferimento As String
        Dim NumeroDocumento As String
        Dim DataDocumento As Integer
        Dim IntestatarioDocumento As String
        Dim DescrizioneIntestatarioDocumento As String
        Dim Protocollo As String
        Dim TipoDocumento As String
        Dim DescrizioneTipoDocumento As String
        Dim DescDoc As String
        Dim DocLinked As Integer
        Dim IntestatarioAlt As String
        Dim FClieFat As String
        Dim FAgente As String
        Dim FCapozona As String
        Dim FConsorzio As String
        Dim FAssociazione As String
        Dim FProdotto As String
        Dim FLotto As Integer
        Dim FCommessa As String
        Dim DataProtocollo As Integer
        Dim Valuta As String
        Dim Importo As Decimal
    End Structure
    ''' <summary>
    ''' Holds the same descriptive fields as InfoScannedDocument, plus the session, user and
    ''' page-count data of a scan that is still in progress.
    ''' </summary>
    Structure TempScanDoc
        Dim Chiave As Integer
        Dim SessionID As String
        Dim UtenteScan As String
        Dim kEtichetta As Integer
        Dim TipoRiferimento As String
        Dim Riferimento As String
        Dim NumeroDocumento As String
        Dim DataDocumento As Integer
        Dim Elemento As String
        Dim Protocollo As String
        Dim TipoDocumento As String
        Dim DescDoc As String
        Dim DocLinked As Integer
        Dim IntestatarioAlt As String
        Dim FClieFat As String
        Dim FAgente As String
        Dim FCapozona As String
        Dim FConsorzio As String
        Dim FAssociazione As String
        Dim FProdotto As String
        Dim FLotto As Integer
        Dim FCommessa As String
        Dim TotPage As Integer
        Dim DataProtocollo As Integer
        Dim Valuta As String
        Dim Importo As Decimal
    End Structure
    ''' <summary>
    ''' One page of a temporary scanned document, tied to it by kDocumento and placed by Ordine; the
    ''' three path fields are kept apart and are not derived from one another.
    ''' </summary>
    Structure TempScanDoc_Page
        Dim Chiave As Integer
        Dim SessionID As String
        Dim UtenteScan As String
        Dim kDocumento As Integer
        Dim Ordine As Integer
        Dim Path As String
        Dim PathImmagine As String
        Dim PathOrigine As String
    End Structure

    ''' <summary>
    ''' Label data prepared for scanning; it carries the fields of InfoScannedDocument under shorter
    ''' names, and Analizzata starts False on a new record.
    ''' </summary>
    Structure EtichettaToScan
        Dim Chiave As Integer
        Dim TipoRif As String
        Dim IDRif As String
        Dim NumeroDoc As String
        Dim DataDoc As Integer
        Dim IntestatarioDoc As String
        Dim DescIntestatarioDoc As String
        Dim ProtocolloDoc As String
        Dim TipoDoc As String
        Dim DescTipoDoc As String
        Dim DescDoc As String
        Dim DocLinked As Integer
        Dim Analizzata As Boolean
        Dim IntestatarioAlt As String
        Dim FClieFat As String
        Dim FAgente As String
        Dim FCapozona As String
        Dim FConsorzio As String
        Dim FAssociazione As String
        Dim FProdotto As String
        Dim FLotto As Integer
        Dim FCommessa As String
        Dim DataProtocollo As Integer
        Dim Valuta As String
        Dim Importo As Decimal
        Dim pwUtente As String
    End Structure

    ''' <summary>
    ''' Default document types for one causal code, one String per document kind; Ciclo is typed as
    ''' FunzioniAnagrafiche.TipoCausale, while the TipoCausale field next to it is plain text.
    ''' </summary>
    Structure CausaliTipoDocDefault
        Dim CodCausale As String
        Dim TipoCausale As String
        Dim Ciclo As FunzioniAnagrafiche.TipoCausale
        Dim OrdVen As String
        Dim AllVen As String
        Dim DDTVen As String
        Dim PKList As String
        Dim FatVen As String
        Dim FatPro As String
        Dim DichLEsp As String
        Dim OffVen As String
        Dim OrdAcq As String
        Dim OrdTer As String
        Dim DDTTra As String
        Dim DDTFor As String
        Dim Fatfor As String
        Dim DDTPod As String
    End Structure

    ''' <summary>
    ''' Single-value search filters. DataProtocollo is a String while the other dates here are
    ''' Integer, and Lotto, AnnoFiscale and the Integer dates are 0 when unset, which is the same
    ''' value as an explicit zero.
    ''' </summary>
    Structure FiltriRicercaDocumento
        Dim CodiceDocumento As Integer
        Dim EleIntestatario As String
        Dim Prodotto As String
        Dim Lotto As Integer
        Dim Commessa As String
        Dim ClieFatt As String
        Dim RifClieSped As String
        Dim Agente As String
        Dim Capozona As String
        Dim Consorzio As String
        Dim Associazione As String
        Dim CausaleVenditaTrasporto As String
        Dim CausaleAcquistoRicezione As String
        Dim Protocollo As String
        Dim DataProtocollo As String
        Dim Valuta As String
        Dim Importo As Decimal
        ''' <summary>
        ''' DataAvvisoScad, Avviso and UtentiAvviso together describe an alert; Avviso defaults to
        ''' False and UtentiAvviso to Nothing.
        ''' </summary>
        Dim DataAvvisoScad As Integer
        Dim Avviso As Boolean
        Dim UtentiAvviso As String
        Dim PeriodoDa As Integer
        Dim PeriodoA As Integer
        Dim AnnoFiscale As Integer
        Dim IdSdi As String
        Dim Ragione As String
        Dim Nome As String
        Dim Cognome As String
        Dim PartitaIva As String
        Dim CodiceFiscale As String
        Dim DataChiusura As Integer
        Dim RagionePA As String
        Dim PrimoProtocollo As String
        Dim DataPrimoProtocollo As Integer
        Dim UltimoProtocollo As String
        Dim DataUltimoProtocollo As Integer
    End Structure
    ''' <summary>
    ''' One extra field for a category and document type: its type, default value, list of values or
    ''' lookup source (DBRif, TabRif, CodRif, DescRif filtered by Condizioni), whether it is
    ''' required, and its Ordine position.
    ''' </summary>
    Structure ConfigPAggDoc
        Dim Categoria As TipoDocBeldezo
        Dim TipoDoc As String
        Dim Campo As String
        ''' <summary>
        ''' Typed by TelnoVan.TelnoVan.TipologiaCampo, while DipendenzaCampo and Lunghezza are free
        ''' text.
        ''' </summary>
        Dim TipologiaCampo As TelnoVan.TelnoVan.TipologiaCampo
        Dim ValorDefault As String
        Dim ListaValori As String
        Dim DBRif As String
        Dim TabRif As String
        Dim CodRif As String
        Dim DescRif As String
        Dim Condizioni As String
        Dim FiltraDitta As Boolean
        Dim FiltraStato As Boolean
        Dim Obbligatorio As Boolean
        Dim Ordine As Integer
        Dim DipendenzaCampo As String
        Dim Lunghezza As String
    End Structure

    Partial Public Class FiltriRicercaDocumenti

        ''' <summary>
        ''' Fills every filter from the given HttpRequest. Each optional argument is the request key
        ''' to read, so a page whose inputs have other names can pass those names instead of the
        ''' cerca defaults. Request must not be Nothing, because the first step indexes it. Each key
        ''' is read once for the test and again for the assignment. No bound is compared with its
        ''' pair, so a Da later than its A is kept as given.
        ''' </summary>
        Public Sub New(ByVal Request As System.Web.HttpRequest, Optional ByVal Req_AppOrig As String = "apporig", Optional ByVal Req_DataRegistrazioneDa As String = "cercadataregistrazioneda", Optional ByVal Req_DestinatarioInvio As String = "cercadestinatarioinvio", Optional ByVal Req_DataInvioDa As String = "cercadatainvioda", Optional ByVal Req_DataInvioA As String = "cercadatainvioa", Optional ByVal Req_TipoDoc As String = "cercatipodoc", Optional ByVal Req_NumeroDoc As String = "cercanumerodoc", Optional ByVal Req_Referenza As String = "cercareferenza", Optional ByVal Req_DescrizioneDoc As String = "cercadescrizionedoc", Optional ByVal Req_DataRegistrazioneA As String = "cercadataregistrazionea", Optional ByVal Req_DataDocumentoDa As String = "cercadatadocumentoda", Optional ByVal Req_DataDocumentoA As String = "cercadatadocumentoa", Optional ByVal Req_EleIntestatario As String = "cercaeleintestatario", Optional ByVal Req_NumeroProto As String = "cercanumeroproto", Optional ByVal Req_ClieFatt As String = "cercacliefatt", Optional ByVal Req_Agente As String = "cercaagente", Optional ByVal Req_Capozona As String = "cercacapozona", Optional ByVal Req_Consorzio As String = "cercaconsorzio", Optional ByVal Req_Associazione As String = "cercaassociazione", Optional ByVal Req_Prodotto As String = "cercaprodotto", Optional ByVal Req_DataProtocolloDa As String = "cercadataprotocolloda", Optional ByVal Req_DataProtocolloA As String = "cercadataprotocolloa", Optional ByVal Req_ValValutaDa As String = "cercavalvalutada", Optional ByVal Req_ValValutaA As String = "cercavalvalutaa", Optional ByVal Req_AnnoFiscale As String = "cercaannofiscale", Optional ByVal Req_IdSdI As String = "cercaidsdi", Optional ByVal Req_Ragione As String = "cercaragione", Optional ByVal Req_Nome As String = "cercanome", Optional ByVal Req_Cognome As String = "cercacognome", Optional ByVal Req_CodiceFiscale As String = "cercacodicefiscale", Optional ByVal Req_PartitaIVA As String = "cercapartitaiva", Optional ByVal Req_NumPrimoProtocollo As String = "cercanumprimoprotocollo", Optional ByVal Req_NumUltimoProtocollo As String = "cercanumultimoprotocollo", Optional ByVal Req_ProtocolloDa As String = "cercaprotocolloda", Optional ByVal Req_ProtocolloA As String = "cercaprotocolloa", Optional ByVal Req_DataChiusuraDa As String = "cercadatachiusurada", Optional ByVal Req_DataChiusuraA As String = "cercadatachiusuraa", Optional ByVal Req_DataPrimoProtocolloDa As String = "cercadataprimoprotocolloda", Optional ByVal Req_DataPrimoProtocolloA As String = "cercadataprimoprotocolloa", Optional ByVal Req_DataUltimoProtocolloDa As String = "cercadataultimoprotocolloda", Optional ByVal Req_DataUltimoProtocolloA As String = "cercadataultimoprotocolloa", Optional ByVal Req_DataAvvisoScadDa As String = "cercadataavvisoscadda", Optional ByVal Req_DataAvvisoScadA As String = "cercadataavvisoscada")
            ' Text filters: a missing key and an empty value both end as Nothing, because VB
            ' compares Nothing as equal to an empty string. Whitespace is not trimmed, so a single
            ' space is kept as a value.
            If Request(Req_AppOrig) Is Nothing OrElse Request(Req_AppOrig) = "" Then
                Me.AppOrig = Nothing
            Else
                Me.AppOrig = Request(Req_AppOrig)
            End If
            If Request(Req_DestinatarioInvio) Is Nothing OrElse Request(Req_DestinatarioInvio) = "" Then
                Me.DestinatarioInvio = Nothing
            Else
                Me.DestinatarioInvio = Request(Req_DestinatarioInvio)
            End If
            ' Date bounds are kept only when TelnoVan.TelnoVan.IsIntDate accepts the raw request
            ' text; any text it rejects becomes Nothing, and no error is raised.
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataInvioDa)) Then
                Me.DataInvioDa = Request(Req_DataInvioDa)
            Else
                Me.DataInvioDa = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataInvioA)) Then
                Me.DataInvioA = Request(Req_DataInvioA)
            Else
                Me.DataInvioA = Nothing
            End If
            ' Example: with cercatipodoc=ABC the filter becomes ABC, while cercatipodoc= or no
            ' such key leaves it Nothing.
            If Request(Req_TipoDoc) Is Nothing OrElse Request(Req_TipoDoc) = "" Then
                Me.TipoDoc = Nothing
            Else
                Me.TipoDoc = Request(Req_TipoDoc)
            End If
            If Request(Req_NumeroDoc) Is Nothing OrElse Request(Req_NumeroDoc) = "" Then
                Me.NumeroDoc = Nothing
            Else
                Me.NumeroDoc = Request(Req_NumeroDoc)
            End If
            If Request(Req_Referenza) Is Nothing OrElse Request(Req_Referenza) = "" Then
                Me.Referenza = Nothing
            Else
                Me.Referenza = Request(Req_Referenza)
            End If
            If Request(Req_DescrizioneDoc) Is Nothing OrElse Request(Req_DescrizioneDoc) = "" Then
                Me.DescrizioneDoc = Nothing
            Else
                Me.DescrizioneDoc = Request(Req_DescrizioneDoc)
            End If
            ' Assigned here although its parameter comes first among the date parameters; the
            ' order does not matter, because each field is filled on its own from its own key.
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataRegistrazioneDa)) Then
                Me.DataRegistrazioneDa = Request(Req_DataRegistrazioneDa)
            Else
                Me.DataRegistrazioneDa = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataRegistrazioneA)) Then
                Me.DataRegistrazioneA = Request(Req_DataRegistrazioneA)
            Else
                Me.DataRegistrazioneA = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataDocumentoDa)) Then
                Me.DataDocumentoDa = Request(Req_DataDocumentoDa)
            Else
                Me.DataDocumentoDa = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataDocumentoA)) Then
                Me.DataDocumentoA = Request(Req_DataDocumentoA)
            Else
                Me.DataDocumentoA = Nothing
            End If
            If Request(Req_EleIntestatario) Is Nothing OrElse Request(Req_EleIntestatario) = "" Then
                Me.EleIntestatario = Nothing
            Else
                Me.EleIntestatario = Request(Req_EleIntestatario)
            End If
            If Request(Req_NumeroProto) Is Nothing OrElse Request(Req_NumeroProto) = "" Then
                Me.NumeroProto = Nothing
            Else
                Me.NumeroProto = Request(Req_NumeroProto)
            End If
            If Request(Req_ClieFatt) Is Nothing OrElse Request(Req_ClieFatt) = "" Then
                Me.ClieFatt = Nothing
            Else
                Me.ClieFatt = Request(Req_ClieFatt)
            End If
            If Request(Req_Agente) Is Nothing OrElse Request(Req_Agente) = "" Then
                Me.Agente = Nothing
            Else
                Me.Agente = Request(Req_Agente)
            End If
            If Request(Req_Capozona) Is Nothing OrElse Request(Req_Capozona) = "" Then
                Me.Capozona = Nothing
            Else
                Me.Capozona = Request(Req_Capozona)
            End If
            If Request(Req_Consorzio) Is Nothing OrElse Request(Req_Consorzio) = "" Then
                Me.Consorzio = Nothing
            Else
                Me.Consorzio = Request(Req_Consorzio)
            End If
            If Request(Req_Associazione) Is Nothing OrElse Request(Req_Associazione) = "" Then
                Me.Associazione = Nothing
            Else
                Me.Associazione = Request(Req_Associazione)
            End If
            If Request(Req_Prodotto) Is Nothing OrElse Request(Req_Prodotto) = "" Then
                Me.Prodotto = Nothing
            Else
                Me.Prodotto = Request(Req_Prodotto)
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataProtocolloDa)) Then
                Me.DataProtocolloDa = Request(Req_DataProtocolloDa)
            Else
                Me.DataProtocolloDa = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataProtocolloA)) Then
                Me.DataProtocolloA = Request(Req_DataProtocolloA)
            Else
                Me.DataProtocolloA = Nothing
            End If
            ' Currency-value bounds get only the blank test, with no IsIntDate or numeric check,
            ' so any non-empty text is assigned.
            If Request(Req_ValValutaDa) Is Nothing OrElse Request(Req_ValValutaDa) = "" Then
                Me.ValValutaDa = Nothing
            Else
                Me.ValValutaDa = Request(Req_ValValutaDa)
            End If
            If Request(Req_ValValutaA) Is Nothing OrElse Request(Req_ValValutaA) = "" Then
                Me.ValValutaA = Nothing
            Else
                Me.ValValutaA = Request(Req_ValValutaA)
            End If
            ' The fiscal year gets the same blank test as text, so a non-numeric year is assigned
            ' as given.
            If Request(Req_AnnoFiscale) Is Nothing OrElse Request(Req_AnnoFiscale) = "" Then
                Me.AnnoFiscale = Nothing
            Else
                Me.AnnoFiscale = Request(Req_AnnoFiscale)
            End If
            If Request(Req_IdSdI) Is Nothing OrElse Request(Req_IdSdI) = "" Then
                Me.IdSdI = Nothing
            Else
                Me.IdSdI = Request(Req_IdSdI)
            End If
            If Request(Req_Ragione) Is Nothing OrElse Request(Req_Ragione) = "" Then
                Me.Ragione = Nothing
            Else
                Me.Ragione = Request(Req_Ragione)
            End If
            If Request(Req_Nome) Is Nothing OrElse Request(Req_Nome) = "" Then
                Me.Nome = Nothing
            Else
                Me.Nome = Request(Req_Nome)
            End If
            If Request(Req_Cognome) Is Nothing OrElse Request(Req_Cognome) = "" Then
                Me.Cognome = Nothing
            Else
                Me.Cognome = Request(Req_Cognome)
            End If
            If Request(Req_CodiceFiscale) Is Nothing OrElse Request(Req_CodiceFiscale) = "" Then
                Me.CodiceFiscale = Nothing
            Else
                Me.CodiceFiscale = Request(Req_CodiceFiscale)
            End If
            If Request(Req_PartitaIVA) Is Nothing OrElse Request(Req_PartitaIVA) = "" Then
                Me.PartitaIVA = Nothing
            Else
                Me.PartitaIVA = Request(Req_PartitaIVA)
            End If
            If Request(Req_NumPrimoProtocollo) Is Nothing OrElse Request(Req_NumPrimoProtocollo) = "" Then
                Me.NumPrimoProtocollo = Nothing
            Else
                Me.NumPrimoProtocollo = Request(Req_NumPrimoProtocollo)
            End If
            If Request(Req_NumUltimoProtocollo) Is Nothing OrElse Request(Req_NumUltimoProtocollo) = "" Then
                Me.NumUltimoProtocollo = Nothing
            Else
                Me.NumUltimoProtocollo = Request(Req_NumUltimoProtocollo)
            End If
            ' The protocol range is taken as text under the same blank-to-Nothing rule, with no
            ' ordering check between its two ends.
            If Request(Req_ProtocolloDa) Is Nothing OrElse Request(Req_ProtocolloDa) = "" Then
                Me.ProtocolloDa = Nothing
            Else
                Me.ProtocolloDa = Request(Req_ProtocolloDa)
            End If
            If Request(Req_ProtocolloA) Is Nothing OrElse Request(Req_ProtocolloA) = "" Then
                Me.ProtocolloA = Nothing
            Else
                Me.ProtocolloA = Request(Req_ProtocolloA)
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataChiusuraDa)) Then
                Me.DataChiusuraDa = Request(Req_DataChiusuraDa)
            Else
                Me.DataChiusuraDa = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataChiusuraA)) Then
                Me.DataChiusuraA = Request(Req_DataChiusuraA)
            Else
                Me.DataChiusuraA = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataPrimoProtocolloDa)) Then
                Me.DataPrimoProtocolloDa = Request(Req_DataPrimoProtocolloDa)
            Else
                Me.DataPrimoProtocolloDa = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataPrimoProtocolloA)) Then
                Me.DataPrimoProtocolloA = Request(Req_DataPrimoProtocolloA)
            Else
                Me.DataPrimoProtocolloA = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataUltimoProtocolloDa)) Then
                Me.DataUltimoProtocolloDa = Request(Req_DataUltimoProtocolloDa)
            Else
                Me.DataUltimoProtocolloDa = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataUltimoProtocolloA)) Then
                Me.DataUltimoProtocolloA = Request(Req_DataUltimoProtocolloA)
            Else
                Me.DataUltimoProtocolloA = Nothing
            End If
            ' Last pair, for the alert due-date range; like the other dates, each end is checked
            ' on its own, so one end may be set while the other stays Nothing.
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataAvvisoScadDa)) Then
                Me.DataAvvisoScadDa = Request(Req_DataAvvisoScadDa)
            Else
                Me.DataAvvisoScadDa = Nothing
            End If
            If TelnoVan.TelnoVan.IsIntDate(Request(Req_DataAvvisoScadA)) Then
                Me.DataAvvisoScadA = Request(Req_DataAvvisoScadA)
            Else
                Me.DataAvvisoScadA = Nothing
            End If
        End Sub

    End Class

End Class
