' Defines the data shapes for promotional campaigns: a campaign header, detail rows with quantity
' tiers, prices, discounts and commissions, plus texts, attachments and free gift items. Two
' lookup functions build on them. Both call RecuperaPromozioniDisponibiliDettagli to get the
' detail rows that fit a customer's type, category, lists, country and association. The date-based
' lookup turns the distinct campaign keys of those rows into full campaigns through
' RecuperaCampagnaPromozionale. The per-product lookup filters the rows by ordered quantity and
' files them into caller-owned hashtables keyed by the order row. Both catch every exception, log
' it with the login user, and report failure as Nothing or False instead of throwing.
Imports Ionic.Zip
Imports TelnoVan.TelnoVan

Partial Public Class FunzioniCampagnePromozionali

#Region "Strutture"

  ''' <summary>
  ''' One tier of a campaign detail. It holds who the detail targets (entity type, list, product,
  ''' categories, entity codes, associations, country) and its Int32 validity ranges. It also holds
  ''' the tier threshold, the price, nine discounts and three commissions, each group paired with an
  ''' action saying how it combines with the existing value.
  ''' </summary>
  Public Structure DettaglioCampagna
    Public Chiave As Int32
    Public ChiaveCampagna As Int32
    Public ChiaveDettaglio As Int32
    Public TipoEntita As String
    Public ListaElementi As Int32
    Public CodiceProdotto As String
    Public ValiditaDa As Int32
    Public ValiditaA As Int32
    Public ValiditaWebDa As Int32
    Public ValiditaWebA As Int32
    Public Imballi As Boolean

    Public NumeroScaglione As Int32
    Public QuantitaScaglione As Decimal
    Public AzionePrezzo As AzionePerPrezzoDettaglioCampagna
    Public PrezzoUnitario As Decimal
    Public AzioneSconti As AzionePerPrezzoDettaglioCampagna
    Public Sconto1 As Decimal
    Public Sconto2 As Decimal
    Public Sconto3 As Decimal
    Public Sconto4 As Decimal
    Public Sconto5 As Decimal
    Public Sconto6 As Decimal
    Public Sconto7 As Decimal
    Public Sconto8 As Decimal
    Public Sconto9 As Decimal
    Public AzioneProAge As AzionePerPrezzoDettaglioCampagna
    Public AzioneProCap As AzionePerPrezzoDettaglioCampagna
    Public AzioneProNeg As AzionePerPrezzoDettaglioCampagna
    Public ProvvigioneAgente As Decimal
    Public ProvvigioneCapozona As Decimal
    Public ProvvigioneNegozio As Decimal
    Public ListaGadgetInOmaggio As ArrayList

    ''' <summary>
    ''' Each of the three string/set pairs below keeps a comma-separated string and a set in step.
    ''' The string setter trims only commas at the ends and rebuilds the set, so ",A,B," gives "A,B"
    ''' and {A,B}, and a value made only of commas gives an empty set. Duplicates collapse in the
    ''' set but not in the string, and "A,,B" puts an empty string in the set. Assigning Nothing
    ''' throws, because Trim is called on it.
    ''' </summary>
    Private _HashCat As HashSet(Of String)
    Private _Categorie As String
    Public Property StrCategorieElemento() As String
      Get
        Return _Categorie
      End Get
      Set(ByVal value As String)
        _Categorie = value.Trim(","c)
        If String.IsNullOrWhiteSpace(_Categorie) Then
          _HashCat = New HashSet(Of String)()
        Else
          _HashCat = New HashSet(Of String)(CStr(_Categorie).Split(","c))
        End If
      End Set
    End Property

    ''' <summary>
    ''' The getter never returns Nothing: it creates an empty set on first read, while the string
    ''' side stays Nothing until a setter runs. The setter stores the caller's set itself and joins
    ''' it once, so later changes to that set are not reflected in StrCategorieElemento.
    ''' </summary>
    Public Property CategorieElemento() As HashSet(Of String)
      Get
        If _HashCat Is Nothing Then _HashCat = New HashSet(Of String)()
        Return _HashCat
      End Get
      Set(ByVal value As HashSet(Of String))
        _Categorie = String.Join(",", value)
        _HashCat = value
      End Set
    End Property

    Private _HashEntita As HashSet(Of String)
    Private _Entita As String
    Public Property StrCodiciEntita() As String
      Get
        Return _Entita
      End Get
      Set(ByVal value As String)
        _Entita = value.Trim(","c)
        If String.IsNullOrWhiteSpace(_Entita) Then
          _HashEntita = New HashSet(Of String)()
        Else
          _HashEntita = New HashSet(Of String)(CStr(_Entita).Split(","c))
        End If
      End Set
    End Property

    ''' <summary>
    ''' Same rules as CategorieElemento, for the entity codes.
    ''' </summary>
    Public Property CodiciEntita() As HashSet(Of String)
      Get
        If _HashEntita Is Nothing Then _HashEntita = New HashSet(Of String)()
        Return _HashEntita
      End Get
      Set(HsEntita As HashSet(Of String))
        _Entita = String.Join(",", HsEntita)
        _HashEntita = HsEntita
      End Set
    End Property

    Private _HashAssoc As HashSet(Of String)
    Private _Assoc As String
    Public Property StrAssociazioni() As String
      Get
        Return _Assoc
      End Get
      Set(ByVal value As String)
        _Assoc = value.Trim(","c)
        If String.IsNullOrWhiteSpace(_Assoc) Then
          _HashAssoc = New HashSet(Of String)()
        Else
          _HashAssoc = New HashSet(Of String)(CStr(_Assoc).Split(","c))
        End If
      End Set
    End Property

    ''' <summary>
    ''' Same rules as CategorieElemento, for the associations.
    ''' </summary>
    Public Property Associazioni() As HashSet(Of String)
      Get
        If _HashAssoc Is Nothing Then _HashAssoc = New HashSet(Of String)()
        Return _HashAssoc
      End Get
      Set(HsAssoc As HashSet(Of String))
        _Assoc = String.Join(",", HsAssoc)
        _HashAssoc = HsAssoc
      End Set
    End Property

    Public Nazione As Int32
  End Structure

#End Region

  ''' <summary>
  ''' Returns the full campaigns that have at least one detail valid for the customer on Data, with
  ''' no product filter. Returns Nothing if the customer, its lists or the details cannot be loaded.
  ''' </summary>
  Public Function RecuperaCampagnePromozioniClienteAllaData(ByRef DBData As Odbc.OdbcConnection, ByVal CodiceCliente As String, ByVal Data As Int32) As ArrayList
    Try
      Dim HsCampagne As New HashSet(Of Int32)
      Dim ArrCampagne As New ArrayList
      Dim FunzElementi As New FunzioniElementi(Login)
      Dim Cliente As FunzioniElementi.AnagraficaElementi = FunzElementi.PrelevaAnagraficaElementi(DBData, CodiceCliente, FunzioniElementi.ModalitaRecuperoindirizzi.NonRecuperare,
                                                                                                   False, False, False, False, False)
      ' A code mismatch means the customer was not found; throwing sends control to the catch, so
      ' the caller gets Nothing.
      If Cliente.Codice <> CodiceCliente Then Throw New Exception("er_PrelevaAnagraficaElementi_" & CodiceCliente)
      Dim ArrListe As ArrayList = FunzElementi.RecuperaListeAppartenenzaCalcolate(DBData, Cliente.Codice)
      If ArrListe Is Nothing Then Throw New Exception("er_RecuperaListeAppartenenzaCalcolate_" & Cliente.Codice)
      ' The computed membership lists are passed on as one comma-joined string, for example lists
      ' 3 and 8 become "3,8".
      Dim ListeAppartenenza As String = String.Join(",", ArrListe.ToArray())
      Dim ArrDettagli As ArrayList = RecuperaPromozioniDisponibiliDettagli(DBData, Cliente.Tipo, Cliente.CategoriaAppartenenza, ListeAppartenenza,
                                                                           Cliente.Codice, False, Cliente.Nazione, Data, "", Cliente.Associazione)
      If ArrDettagli Is Nothing Then Throw New Exception("er_RecuperaPromozioniDisponibiliDettagli_" & Cliente.Codice & "_" & CStr(Data))
      ' Several tiers or details share a campaign, so keys are collected in a set first. For
      ' example, rows with campaign keys 5, 5 and 7 cause one fetch of campaign 5 and one of
      ' campaign 7.
      For Each Dettaglio As DettaglioCampagna In ArrDettagli
        HsCampagne.Add(Dettaglio.ChiaveCampagna)
      Next
      For Each ChiaveCamp As Int32 In HsCampagne
        ArrCampagne.Add(RecuperaCampagnaPromozionale(DBData, ChiaveCamp, True))
      Next
      Return ArrCampagne
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Checks one product at today's date and records the details it qualifies for under ObjRiga.
  ''' HashDettagli gets the list of qualifying rows; HashDettagliNonAppl gets one row when offers
  ''' exist but the quantity reaches none of them. The ByRef tables must already exist and must not
  ''' yet contain ObjRiga, because Hashtable.Add throws on a duplicate key, which makes the result
  ''' False.
  ''' </summary>
  Public Function RecuperaCampagnePromozioniDaApplicare(ByRef DBData As Odbc.OdbcConnection, ByVal Cliente As FunzioniElementi.AnagraficaElementi, ByVal ListeAppartenenza As String,
                                                       ByVal ObjRiga As Object, ByVal Qta As Decimal, ByVal Prodotto As String, ByRef HashDettagli As Hashtable, ByRef HashDettagliNonAppl As Hashtable) As Boolean
    Try
      Dim HsProdotti As New HashSet(Of String)
      Dim ArrCampagne As New ArrayList
      ArrCampagne = RecuperaPromozioniDisponibiliDettagli(DBData, Cliente.Tipo, Cliente.CategoriaAppartenenza, ListeAppartenenza,
                                                          Cliente.Codice, False, Cliente.Nazione, CInt(Now.ToString("yyyyMMdd")), Prodotto, Cliente.Associazione)
      Dim ArrdettagliAppl As New ArrayList
      ' Starting from 0, consecutive rows with the same detail key are collapsed, keeping the
      ' first one that qualifies in the order returned. For example, tiers 1, 10 and 50 of detail
      ' 12 with Qta 20 keep only the tier-1 row. This relies on the rows of one detail arriving
      ' next to each other.
      Dim PrecedenteChiaveDett As Int32 = 0
      For Each Dettaglio As DettaglioCampagna In ArrCampagne
        ' A threshold equal to Qta still qualifies; only larger thresholds are skipped.
        If Dettaglio.QuantitaScaglione > Qta Then Continue For
        If PrecedenteChiaveDett <> Dettaglio.ChiaveDettaglio Then ArrdettagliAppl.Add(Dettaglio)
        PrecedenteChiaveDett = Dettaglio.ChiaveDettaglio
      Next
      If ArrdettagliAppl.Count > 0 Then
        HashDettagli.Add(ObjRiga, ArrdettagliAppl)
      Else
        If ArrCampagne.Count > 0 Then
          ' The last row returned stands as the example of an offer the quantity did not reach.
          If HsProdotti.Add(Prodotto) Then HashDettagliNonAppl.Add(ObjRiga, ArrCampagne.Item(ArrCampagne.Count - 1))
        End If
      End If
      Return True
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Campaign header; its validity ranges, like the detail's, are Int32 values.
  ''' </summary>
  Public Structure CampagnaPromozionale
    Public Chiave As Int32
    Public Codice As String
    Public Descrizione As String
    Public ValiditaDa As Int32
    Public ValiditaA As Int32
    Public ValiditaWebDa As Int32
    Public ValiditaWebA As Int32
    Public UrlRewrite As String
    Public DescrizioniInLingua As ArrayList
    Public Nazione As Int32
    Public InsDescPromo As Boolean
  End Structure

  Public Enum TipoTestoCampagna
    Attuale
    Temporaneo
  End Enum

  ''' <summary>
  ''' The Inuse, UserInuse and PrgInuse fields here and in the next structures travel with each
  ''' record alongside its key and campaign key.
  ''' </summary>
  Public Structure TestoCampagna
    Public Inuse As Boolean
    Public UserInuse As String
    Public PrgInuse As String
    Public Chiave As Int32
    Public ChiaveCampagna As Int32
    Public TipoTesto As TipoTestoCampagna
    Public Lingua As String
    Public CodiceDocumento As Int32
    Public ImmaginiAllegate As String
  End Structure

  ''' <summary>
  ''' Each sales stage has a transitory value followed by its definitive one, with odd numbers
  ''' transitory. FatturaVenditaDettaglio is an alias equal to FatVen, 8.
  ''' </summary>
  Public Enum TipoDocumento
    OffVenTran = 1          ' Offerta Vendita Transitorio
    OffVen = 2              ' Offerta Vendita        
    OrdVenTran = 3          ' Ordine Vendita Transitorio
    OrdVen = 4              ' Ordine Vendita
    DDTVenTran = 5          ' Ddt Vendita Transitorio
    DDTVen = 6              ' Ddt Vendita
    FatVenTran = 7          ' Fattura Vendita Transitorio
    FatVen = 8              ' Fattura Vendita
      FatturaVenditaDettaglio = FatVen
  End Enum

  Public Structure AllegatoCampagna
    Public Inuse As Boolean
    Public UserInuse As String
    Public PrgInuse As String
    Public Chiave As Int32
    Public ChiaveCampagna As Int32
    Public CodiceDocumento As String
    Public Descrizione As String
    Public Predefinito As Boolean
    Public TipoDocumento As String
    Public TipoImmagine As String
    Public VisualizzaWeb As Boolean
    Public DescrizioniInLingua As ArrayList
  End Structure

  ''' <summary>
  ''' One gift product and quantity tied to a campaign detail;
  ''' DettaglioCampagna.ListaGadgetInOmaggio holds such items.
  ''' </summary>
  Public Structure GadgetInOmaggioDettaglioCampagna
    Public Inuse As Boolean
    Public UserInuse As String
    Public PrgInuse As String
    Public Chiave As Int32
    Public ChiaveCampagna As Int32
    Public ChiaveDettaglio As Int32
    Public CodiceProdotto As String
    Public Quantita As Decimal
  End Structure

  ''' <summary>
  ''' The values are Sostituisci 0, Aggiungi 1 and SostituisciPosizione 2. The aliases share values,
  ''' so AggiungiAgliSconti compares equal to Aggiungi and SostituisciSconti to Sostituisci.
  ''' </summary>
  Public Enum AzionePerPrezzoDettaglioCampagna
    Sostituisci
    Aggiungi
    SostituisciPosizione
      AggiungiAgliSconti = Aggiungi : SostituisciSconti = Sostituisci
  End Enum

End Class
