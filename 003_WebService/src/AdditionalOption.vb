Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' As a Structure, it is copied on each assignment and ByVal pass, so changing a copy leaves the
''' original untouched. A default instance has Nothing strings, zero integers and False flags.
''' ListType, ListOrigin and ConfirmExcess are plain integers with no range check here, so any value
''' set is carried through unchanged.
''' </summary>
Public Structure AdditionalOption
    ' Codice
    <DataMember()>
    Public Property Code As String

    ' Codice Magazzino Fonte
    <DataMember()>
    Public Property OriginWarehouse As String

    ' Codice Magazzino Destinazione
    <DataMember()>
    Public Property DestinationWarehouse As String

    ' Codice Entità Inventario
    <DataMember()>
    Public Property Entity As String

    ' Descrizione Entità Inventario
    <DataMember()>
    Public Property EntityDescription As String

    ' Descrizione Opzione
    <DataMember()>
    Public Property Description As String

    ' Tipo Lista
    <DataMember()>
    Public Property ListType As Integer

    ' Origine Lista
    <DataMember()>
    Public Property ListOrigin As Integer

    ' Descrizione Lista
    <DataMember()>
    Public Property ListDescription As String


    ' Codice Sito Fonte
    <DataMember()>
    Public Property OriginSite As String

    ' Codice Sito Destinazione
    <DataMember()>
    Public Property DestinationSite As String

    ' Limita Quantità Massima al Magazzino Fonte
    <DataMember()>
    Public Property LimitQuantity As Boolean

    ' Permetti Aggiunta Prodotti
    <DataMember()>
    Public Property AddProduct As Boolean

    'Codice(i) sito Fonte Escluso dalle selezioni
    <DataMember()>
    Public Property ExcludeOriginSite As String

    ' Codice(i) sito Destinazione Escluso dalle selezioni
    <DataMember()>
    Public Property ExcludeDestinationSite As String

    ' Codice sito origine ricevimento e sito destinazione ricevimento devono essere diversi
    Public Property BlockSameSite As Boolean

    ' Abilita la gestione delle liste in locale
    <DataMember()>
    Public Property CreateLocalList As Boolean

    'Gestione delle tolleranze nel ricevimento
    <DataMember()>
    Public Property ConfirmExcess As Integer

    ' Codice situazione magazzino Fonte
    <DataMember()>
    Public Property OriginSiteUse As SiteUse

    ' Codice situazione magazzino Destinazione
    <DataMember()>
    Public Property DestinationSiteUse As SiteUse

    ' Checkbox Utilizzo Peso
    <DataMember()>
    Public Property UseWeight As Boolean

    'Gestione della confezione quando abilitata sulla voce del menu dei prelievi
    <DataMember()>
    Public Property EnablePackingFunction As Boolean

    'Password di prelievo
    <DataMember()>
    Public Property UseWithdrawalPassword As Boolean

End Structure
