Imports System.Net.Http

Namespace Warehouse
    ''' <summary>
    ''' Header of a picking or transfer list exchanged with clients. As a structure it is copied on
    ''' every assignment, but RowsList and the lists inside its rows are not copied, so editing rows
    ''' through one copy also changes the rows seen by the other.
    ''' </summary>
    <Runtime.Serialization.DataContract> _
    Public Structure PickingList
        ''' <summary>
        ''' Wire names are taken from the property names, so renaming any DataMember changes the
        ''' contract clients see. Members without an explicit Order are written alphabetically, so
        ''' moving these lines does not change the serialized order.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property ID As String
        ''' <summary>
        ''' In a structure built with New, the numeric fields start at 0 and the strings and lists
        ''' start as Nothing, so 0 is also what an unset Key reads as.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property Key As Integer
        <Runtime.Serialization.DataMember> Public Property Number As String
        <Runtime.Serialization.DataMember> Public Property ListDate As String
        <Runtime.Serialization.DataMember> Public Property ListUpdateDate As String
        <Runtime.Serialization.DataMember> Public Property User As String
        <Runtime.Serialization.DataMember> Public Property UserDescription As String
        <Runtime.Serialization.DataMember> Public Property Description As String
        <Runtime.Serialization.DataMember> Public Property State As ListState
        <Runtime.Serialization.DataMember> Public Property Type As PWKernel.FunzioniMagazzino.TipoListaMovimentazione  '-- Tipo della lista
        <Runtime.Serialization.DataMember> Public Property Origin As Integer '-- Shortcut del menu (leftbar) in cui è visibile la lista 1 = Lista nuova, 2 = Lista storico, 3 = Lista delle bozze
        ''' <summary>
        ''' Nothing until assigned, because a structure runs no field initialisers. Consumers must
        ''' handle a missing list as well as an empty one.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property RowsList As List(Of PickingList_Row) ' elenco delle righe del documento di trasferimento/lavoro
        <Runtime.Serialization.DataMember> Public Property ConfirmExcess As Integer ' in caso di eccedenze, conferma obbligatoria dell'utente (1=Si; 0=No; 2=Automaticamente)
        <Runtime.Serialization.DataMember> Public Property OriginWarehouse As String ' magazzino di origine aziendale
        <Runtime.Serialization.DataMember> Public Property DestinationWarehouse As String ' magazzino di destinazione aziendale
        <Runtime.Serialization.DataMember> Public Property ShowRowOriginWarehouse As Boolean ' gestione della visibilità del campo OriginWarehouse nella riga della lista (0 = non visibile;  1 = visibile)
        <Runtime.Serialization.DataMember> Public Property ShowRowDestinationWarehouse As Boolean ' gestione della visibilità del campo DestinationWarehouse nella riga della lista (0 = non visibile;  1 = visibile)
        <Runtime.Serialization.DataMember> Public Property Entity As String ' classe (spaziale) di lavoro ("RIS", "LAV", "BOZZA")
        <Runtime.Serialization.DataMember> Public Property ErrorType As ErrorTypeList ' gestione degli errori della lista
        <Runtime.Serialization.DataMember> Public Property OriginSiteDefault As String ' sede di origine predefinita
        <Runtime.Serialization.DataMember> Public Property DestinationSiteDefault As String ' sede di destinazione predefinita
        <Runtime.Serialization.DataMember> Public Property ConfigurationCode As String ' tipo di configurazione della lista
        <Runtime.Serialization.DataMember> Public Property AddNewProduct As Boolean ' nella configurazione attiva è possibile aggiungere nuovi prodotti durante le operazioni di ricerca ed inserimento dei documenti
        <Runtime.Serialization.DataMember> Public Property LimitProductQuantity As Boolean ' nella configurazione attiva è possibile modificare la quantità dei prodotti durante le operazioni di ricerca ed inserimento dei documenti
        <Runtime.Serialization.DataMember> Public Property ExcludeOriginSite As String ' sedi produttive da escludere come sede di origine
        <Runtime.Serialization.DataMember> Public Property ExcludeDestinationSite As String ' sedi produttive da escludere come sede di destinazione
        <Runtime.Serialization.DataMember> Public Property BlockSameSite As Boolean ' blocco per sedi di origine e destinazione uguali
        <Runtime.Serialization.DataMember> Public Property CreateLocalList As Boolean ' permetti la generazione delle liste di lavoro su sedi diverse da quella di appartenenza dell'utente
        <Runtime.Serialization.DataMember> Public Property UseWithdrawalPassword As Boolean ' se l'utente abilita la conferma password durante i prelievi
        <Runtime.Serialization.DataMember> Public Property OriginSiteUse As SiteUse
        <Runtime.Serialization.DataMember> Public Property DestinationSiteUse As SiteUse
        <Runtime.Serialization.DataMember> Public Property ChildList As Integer ' (Keys.Magint) numero di liste derivate dalla lista attuale 
        <Runtime.Serialization.DataMember> Public Property ChildListClosed As Integer ' (Keys.Magint) numero di liste derivate chiuse
        <Runtime.Serialization.DataMember> Public Property CurrentPallet As Integer ' (Keys.Magint) Numero del bancale predefinito per le operazioni di carico/scarico (se maggiore di 0 significa che la lista è slotting e che possiede un bancale predefinito)
        <Runtime.Serialization.DataMember> Public Property CurrentParcels As Integer ' (Keys.Magint) Numero dei colli associabili al bancale (quando editMagPalletParcels = True)
        <Runtime.Serialization.DataMember> Public Property CurrentPalletCode As String ' Codice del bancale nella lista
        <Runtime.Serialization.DataMember> Public Property CurrentBoxCode As String ' Codice del vano corrente
        <Runtime.Serialization.DataMember> Public Property ForceNegativityWithdrawal As Boolean ' Indica che sulla prima riga inserita non ci sono vincoli sulle giacenze per la lista corrente
        <Runtime.Serialization.DataMember> Public Property TagConfigurationKey As Integer ' Key della TagConfiguration predefinita (0 se non definita)
    End Structure

    ''' <summary>
    ''' Reply envelope for a single list. Its only member travels under the name "ar", so renaming
    ''' the property breaks existing clients.
    ''' </summary>
    <Runtime.Serialization.DataContract> _
    Public Structure SendPickingListResult
        <Runtime.Serialization.DataMember> Public Property ar As PickingList
    End Structure

    ''' <summary>
    ''' One product row of a list. The same copy rule as the header applies: scalar fields are
    ''' copied, while the withdrawal, stock and barcode lists are shared between copies.
    ''' </summary>
    <Runtime.Serialization.DataContract> _
    Public Structure PickingList_Row
        <Runtime.Serialization.DataMember> Public Property ID As String
        <Runtime.Serialization.DataMember> Public Property Key As Integer
        <Runtime.Serialization.DataMember> Public Property LotKey As Integer ' Keys.Maglotto di tipo Maglotto scelto di default
        <Runtime.Serialization.DataMember> Public Property LotNumberSuggested As Boolean ' Indica se la colonna del lotto è stata compilata in automatico
        <Runtime.Serialization.DataMember> Public Property SiteSuggested As Boolean ' Indica se la sede produttiva è stata suggerita dal sistema
        <Runtime.Serialization.DataMember> Public Property OriginSiteCode As String
        <Runtime.Serialization.DataMember> Public Property DestinationSiteCode As String
        <Runtime.Serialization.DataMember> Public Property ProductCode As String
        <Runtime.Serialization.DataMember> Public Property ProductDescription As String
        <Runtime.Serialization.DataMember> Public Property OriginWarehouse As String
        <Runtime.Serialization.DataMember> Public Property DestinationWarehouse As String
        ''' <summary>
        ''' Decimal keeps fractional quantities exact; for example, 0.1 added ten times gives
        ''' exactly 1, which a Double would not.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property Quantity As Decimal ' quantità movimentata
        <Runtime.Serialization.DataMember> Public Property CompletedQuantity As Decimal ' quantità movimentata completata da più operatori
        <Runtime.Serialization.DataMember> Public Property UnitOfMeasure As String ' Unità di misura inserita
        ''' <summary>
        ''' Each row carries its own withdrawals and the stocks they can draw from. Like the other
        ''' lists here, it is Nothing by default.
        ''' </summary>
        <Runtime.Serialization.DataMember> Public Property WithdrawalsList As List(Of PickingList_Row_Withdrawal) ' elenco righe di prelievo del documento di prelievi
        <Runtime.Serialization.DataMember> Public Property StocksList As List(Of PickingList_Row_Stock) ' elenco giacenze prelevabili
        <Runtime.Serialization.DataMember> Public Property ErrorType As ErrorTypeRow 'Tipo di errore presente sulla riga
        <Runtime.Serialization.DataMember> Public Property BarcodeList As List(Of AdditionalBarcode) ' lista di barcode aggiuntivi da riconoscere al posto del codice prodotto
        <Runtime.Serialization.DataMember> Public Property MandatoryLotCode As Boolean ' Se inserito il codice lotto diventa obbligatorio inserirlo
        <Runtime.Serialization.DataMember> Public Property QualityControl As Integer ' Tipo controllo qualità (0 = Non presente; 1 = Condizionale; 2 = Obbligatorio) 
        <Runtime.Serialization.DataMember> Public Property LastUpdate As String
    End Structure

    Public Structure AdditionalBarcode
        <Runtime.Serialization.DataMember> Public Property Barcode As String ' codice barcode alternativo al codice prodotto
    End Structure
End Namespace
