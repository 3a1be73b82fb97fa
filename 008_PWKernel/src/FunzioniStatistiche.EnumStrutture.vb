' Declares the enumerations, value structures and the one delegate type that the
' FunzioniStatistiche statistics code uses to label row kinds and carry per-record results; none
' of them holds logic. The enums classify rows for sales, purchasing, stock and
' delivery-performance reports, parameter modes and pivot placement. The structures group fields
' such as twelve numbered value slots, parameter rows and saved column settings. Every structure
' is a value type, so assigning one copies all its fields, and an enum field left unset holds
' whichever member equals zero.
Imports System.Data.SqlClient
Imports TelnoVan.ExtensionMethods
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniStatisticheUtility
Imports System.Drawing.Printing
Imports System.Net.Mime.MediaTypeNames

Partial Public Class FunzioniStatistiche
#Region "04 ___________________ FATTURATO __________________"
#Region "05 FATTURATO: enumeratori e strutture"
    ''' <summary>
    ''' Members take implicit values from 0 in declared order, so an unset variable reads as
    ''' giacenze, and inserting a member anywhere but the end renumbers every later one.
    ''' </summary>
    Public Enum tipoRigaStMaga
        giacenze
        scorte
        impegni
        ordAcqOpen
        ordTerOpen
        ordPrzOpen
        consumi
        vendita
        consumiMTeorici
        consumoMedioAnno
        consumiAnnui
        giacMediaAnno
    End Enum

    Public Enum tipoRigaStPerformanceCons
        RK
        PK
        SA
        RK_Ordinato
        PK_Ordinato
    End Enum
    Public Enum calcPerformaSuPeriodo
        days
        weeks
    End Enum
    ''' <summary>
    ''' Values are pinned explicitly, so 0, 1 and 2 stay fixed even if the members are reordered.
    ''' </summary>
    Public Enum TipoRigaConsEff
        ProduzioneInterna = 0
        Terzista = 1
        Vendita = 2
    End Enum
    ''' <summary>
    ''' Nessuna is pinned to 0 and the rest count up from it, Daa = 1 through Aggiungi = 6;
    ''' Parametro stores its Modalita as a String, so turning it into this enum is left to the code
    ''' that reads it.
    ''' </summary>
    Public Enum ModalitaRigaParametri
        Nessuna = 0
        Daa
        Simile
        Multi
        Escludi
        Uguale
        Aggiungi
    End Enum
    ''' <summary>
    ''' Nessuno = 0 is the default, so a freshly declared Parametro has no pivot role; Colonna (1)
    ''' and Riga (2) place a field on an axis, and the Val_ members, Val_Somma (3) through
    ''' Val_VarianzaPop (13), each pick an aggregation for a value field.
    ''' </summary>
    Public Enum ConfigCampoPivot
        Nessuno = 0
        Colonna
        Riga
        Val_Somma
        Val_Conteggio
        Val_Media
        Val_Max
        Val_Min
        Val_Prodotto
        Val_ContaNumeri
        Val_Devstandard
        Val_DevstandardPop
        Val_Varianza
        Val_VarianzaPop
    End Enum
    ''' <summary>
    ''' No value is pinned, so OrdiniAperti is 0 and Resi is 25; appending new kinds at the end
    ''' leaves existing numbers unchanged.
    ''' </summary>
    Public Enum TipoRigaFatturato
        OrdiniAperti
        Bollettato
        Fatturato
        OmaggioOrdiniAperti
        OmaggioBollettato
        OrdiniAcquisiti
        CostiOrdAperti
        CostiBollettato
        CostiFatturato
        OrdAcquisitiXDataCons
        rettProvvigFatturato
        rettProvvigSosFatt
        FatturataDtFatt
        FatturatoLordo
        OrdiniAperti_NonAllestiti
        OrdiniAperti_Allestiti
        OmaggioOrdiniAperti_NonAllestiti
        OmaggioOrdiniAperti_Allestiti
        OrdiniAperti_Previsionali
        OmaggioOrdiniAperti_Previsionali
        BudgetVendite
        BollettatoForzatoFatturato
        OmaggioBollettatoForzatoFatturato
        MovimentiMagaVendite
        DocumentiNoMovMaga
        Resi
    End Enum
    ''' <summary>
    ''' Values are partly explicit and out of declared order, so adding a member needs an explicit
    ''' value to avoid reusing a number already taken.
    ''' </summary>
    Public Enum TipoRigaApprovvigionamenti
        ''' <summary>
        ''' Nessuno is -1, so the zero default of an unset variable is AcquistiOrdAperti, not
        ''' Nessuno.
        ''' </summary>
        Nessuno = -1
        AcquistiOrdAperti
        AcquistiQRicevuta
        AcquistiQRicevutaFatt
        ''' <summary>
        ''' The explicit 10 breaks the sequence; the next member is pinned back to 3, and without
        ''' that it would become 11 and clash with TerzistiQRicevutaFatt_DataFatt.
        ''' </summary>
        AcquistiQRicevutaFatt_DataFatt = 10
        TerzistiOrdAperti = 3
        TerzistiQRicevuta
        TerzistiQRicevutaFatt
        TerzistiQRicevutaFatt_DataFatt = 11
        ''' <summary>
        ''' Trasporti restarts at 6 and the three members after it take 7, 8 and 9; a member added
        ''' after AcquistatoTot without a value would take 10, the same as
        ''' AcquistiQRicevutaFatt_DataFatt.
        ''' </summary>
        Trasporti = 6
        AcquistiQRicTot
        TerzistiQRicTot
        AcquistatoTot
        ''' <summary>
        ''' From here every value is explicit, 12 through 17, continuing after the 10 and 11 used
        ''' above.
        ''' </summary>
        AcquistiQRicTotDataMov = 12
        TerzistiQRicTotDataMov = 13
        AcquistiOrdAperti_DataImmissione = 14
        AcquistiQRicevutaDataMov = 15
        TerzistiQRicevutaDataMov = 16
        MovimentiMagaAcquisti = 17
    End Enum
#End Region
#Region "06 FATTURATO: funzioni"

#End Region
#End Region
#Region "01 RETTIFICA FATTURATO"
    ''' <summary>
    ''' Levels rise from MoltoBasso (1) to MoltoAlto (5), so numeric comparisons follow their order;
    ''' an unset variable is Singolo (0), not Nullo (-1).
    ''' </summary>
    Public Enum ScaglioneAnalisiFamiglia
        Nullo = -1
        Singolo = 0
        MoltoBasso = 1
        Basso = 2
        Medio = 3
        Alto = 4
        MoltoAlto = 5
    End Enum
    ''' <summary>
    ''' Being a structure, an element read from a list is a copy, so changing ValDif on it does not
    ''' update the stored element.
    ''' </summary>
    Public Structure RettificaFatturato
        Dim Chiave As Integer
        Dim Anno As Integer
        Dim Mese As Integer
        Dim ClieFat As String
        Dim ClieSped As String
        Dim ClieRett As String
        Dim ValDif As Decimal
    End Structure
#End Region
#Region "02 FunzioniStatisticheParametri: Parametro"
    ''' <summary>
    ''' Struttura che descrive una singola riga di parametro
    ''' </summary>
    ''' <remarks>
    ''' Utilizzare ModalitaRigaParametri per il campo Modalita, Ordine
    ''' </remarks>
    Public Structure Parametro
        Dim Stato As String
        Dim Chiave As Integer
        Dim UtenteCreazione As String
        Dim DataCreazione As Date
        Dim Sessione As String
        Dim Ricerca As Integer
        Dim Programma As String
        Dim Campo As String
        Dim Valore As String
        Dim Modalita As String
        Dim Ordine As Integer
        Dim Descrizione As String
        Dim Subtotale As Boolean
        Dim ModalitaSubtotale As String
        Dim Pivot As ConfigCampoPivot
    End Structure
    ''' <summary>
    ''' Struttura che descrive un set di parametri
    ''' </summary>
    Public Structure TestataParametri
        Dim Chiave As Integer
        Dim UtenteCreazione As String
        Dim DataCreazione As Date
        Dim Sessione As String
        Dim Programma As String
        Dim Utente As String
        Dim Data As Integer
        Dim NomeRicerca As String
        Dim Condividi As Boolean
    End Structure
#End Region
#Region "03 Costi Unitari: RigaStatCostiUnit"
    ''' <summary>
    ''' Valore01 to Valore12 each pair with the TipoVal string of the same number; they are separate
    ''' fields, not an array, so code reaching slot n must name that field.
    ''' </summary>
    Public Structure RigaStatCostiUnit
        Dim Anno As Integer
        Dim Prodotto As String
        Dim Magazzino As String
        Dim UM As String
        Dim Valore01 As Decimal
        Dim Valore02 As Decimal
        Dim Valore03 As Decimal
        Dim Valore04 As Decimal
        Dim Valore05 As Decimal
        Dim Valore06 As Decimal
        Dim Valore07 As Decimal
        Dim Valore08 As Decimal
        Dim Valore09 As Decimal
        Dim Valore10 As Decimal
        Dim Valore11 As Decimal
        Dim Valore12 As Decimal
        Dim TipoVal01 As String
        Dim TipoVal02 As String
        Dim TipoVal03 As String
        Dim TipoVal04 As String
        Dim TipoVal05 As String
        Dim TipoVal06 As String
        Dim TipoVal07 As String
        Dim TipoVal08 As String
        Dim TipoVal09 As String
        Dim TipoVal10 As String
        Dim TipoVal11 As String
        Dim TipoVal12 As String
    End Structure
#End Region
#Region "05 Dettaglio (per analisi costi)"
    Public Structure Dettaglio
        Dim Codice As String
        Dim Descrizione As String
        Dim Tabella As String
        Dim DataBase As String
        Dim CampoCodice As String
        Dim CampoDescrizione As String
        Dim Condizione As String
        Dim LunghezzaMax As String
    End Structure
#End Region
    ''' <summary>
    ''' Nullo = 0 is the default of an unset variable; the other members take 1 through 8 in
    ''' declared order.
    ''' </summary>
    Public Enum Interpretazione
        Nullo = 0
        MonoAcquisto
        MoltoSbilanciato
        Sbilanciato
        SbilanciatoParziale
        Equilibrato
        Ideale
        Anomalia
        ScarsiVolumi
    End Enum
    Public Structure StatisticheVenditaProdotto_Anno
        Dim OrdiniAperti As Decimal
        Dim Consegnato As Decimal
        Dim PrezzoMedio As Decimal
        Dim CostoMedio As Decimal
        Dim Margine As Decimal
        Dim Moltiplicatore As Decimal
        Dim Ricarico As Decimal
    End Structure
    Public Enum RaggruppamentoOrigine
        RigaNormale = 0
        DistintaBase = 1
        Promozione = 2
        VoceSpesa = 3
    End Enum
    ''' <summary>
    ''' Year, month and week kept together as one value; all three are 0 when unset.
    ''' </summary>
    Public Structure FiscalCalendarPoint
        Dim Anno As Integer
        Dim Mese As Integer
        Dim Sett As Integer
    End Structure
    ''' <summary>
    ''' One Boolean flag per column name, all False when the structure is first declared, alongside
    ''' the key and description fields.
    ''' </summary>
    Public Structure ConfColonneMargini
        Dim Chiave As Integer
        Dim DescSave As String
        Dim Qta As Boolean
        Dim PercQta As Boolean
        Dim RicavoNetto As Boolean
        Dim CostoDiba As Boolean
        Dim MargineDiba As Boolean
        Dim RicavoServizi As Boolean
        Dim CostoServizi As Boolean
        Dim RicavoAgg As Boolean
        Dim CostoAgg As Boolean
        Dim RicavoPompe As Boolean
        Dim CostoPompe As Boolean
        Dim IntPompe As Boolean
        Dim CostoTrasp As Boolean
        Dim IntTrasp As Boolean
        Dim MargineNetto As Boolean
        Dim MargineValore As Boolean
        Dim PwInUser As String
        Dim PwInDate As Integer
    End Structure
    ''' <summary>
    ''' Quantity and value fields come in pairs for the requested, delivered, InT, La1 and La2
    ''' groups, and the last three groups also carry an integer NoC count.
    ''' </summary>
    Public Structure ValStatPerformanceCons
        Dim QtaRich As Decimal
        Dim ValRich As Decimal
        Dim QtaCons As Decimal
        Dim ValCons As Decimal
        Dim QtaInT As Decimal
        Dim ValInT As Decimal
        Dim NoCInT As Integer
        Dim QtaLa1 As Decimal
        Dim ValLa1 As Decimal
        Dim NoCLa1 As Integer
        Dim QtaLa2 As Decimal
        Dim ValLa2 As Decimal
        Dim NoCLa2 As Integer
        Dim CostoCons As Decimal
        Dim GGSped As Decimal
    End Structure
    ''' <summary>
    ''' QU01 to QU12 and VA01 to VA12 form twelve matching quantity/value slot pairs, with clieFatt
    ''' as the only text field.
    ''' </summary>
    Public Structure ValoriStat
        Dim clieFatt As String
        Dim QU01 As Decimal
        Dim QU02 As Decimal
        Dim QU03 As Decimal
        Dim QU04 As Decimal
        Dim QU05 As Decimal
        Dim QU06 As Decimal
        Dim QU07 As Decimal
        Dim QU08 As Decimal
        Dim QU09 As Decimal
        Dim QU10 As Decimal
        Dim QU11 As Decimal
        Dim QU12 As Decimal
        Dim VA01 As Decimal
        Dim VA02 As Decimal
        Dim VA03 As Decimal
        Dim VA04 As Decimal
        Dim VA05 As Decimal
        Dim VA06 As Decimal
        Dim VA07 As Decimal
        Dim VA08 As Decimal
        Dim VA09 As Decimal
        Dim VA10 As Decimal
        Dim VA11 As Decimal
        Dim VA12 As Decimal
    End Structure

    ''' <summary>
    ''' Any function with this signature can be supplied; the three measures are nullable, so a
    ''' caller can pass Nothing, and how a missing value is weighed is up to the supplied function.
    ''' </summary>
    Public Delegate Function ApplicaPesiOpportunityScore(ByVal Marginalita As Nullable(Of Decimal), ByVal Rotazione As Nullable(Of Decimal), ByVal Stagionalita As Nullable(Of Decimal), ByVal Disponibilita As BooleanFilter) As Decimal
End Class
