''' <summary>
''' Rappresenta la struttura statistica di una riga per la creazione di
''' una prelievo picking manuale
''' </summary>
<Runtime.Serialization.DataContract()>
Public Structure PickingList_Row_Withdrawal
    ''' <summary>
    ''' Codice del prodotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ID As String
    ''' <summary>
    ''' Chiave del singolo articolo
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Key As Integer
    ''' <summary>
    ''' Data di scarico del prodotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property WDate As String
    ''' <summary>
    ''' Quantita del prodotto scaricato
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Quantity As Decimal
    ''' <summary>
    ''' Codice sito di provenienza
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property OriginSite As String
    ''' <summary>
    ''' Codice sito di destinazione
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property DestinationSite As String
    ''' <summary>
    ''' Numero di lotto del prodotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property LotNumber As String
    ''' <summary>
    ''' Serial Number del prodotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property SerialLabelNumber As String
    ''' <summary>
    ''' Serial return number del prodotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property SerialCodeNumber As String
    ''' <summary>
    ''' Data del lotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property LotDate As String
    ''' <summary>
    ''' data di scadenza del lotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property LotExpDate As String
    ''' <summary>
    ''' Magazzino di provenienza
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property OriginWarehouse As String
    ''' <summary>
    ''' Magazzino di destinazione
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property DestinationWarehouse As String
    ''' <summary>
    ''' Indica il possibile tipo di errore riscontrato
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ErrorType As ErrorTypeWithdrawal
    ''' <summary>
    ''' Descrizione dlel'unita di misura
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property UMWeight As String
    ''' <summary>
    ''' Peso lordo inserito manualmente
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Weight As Decimal
    ''' <summary>
    ''' numero di pallet
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Pallet As Integer
    ''' <summary>
    ''' Numero di colli
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Parcels As Integer
    ''' <summary>
    ''' Chiave del lotto da movimentare
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ChiaveLotto As Integer
    ''' <summary>
    ''' Chiave della testata lotto da movimentare
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ChiaveTestataLotto As Integer
    ''' <summary>
    ''' effettua la registrazione manuale
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ManualUpdate As Boolean
End Structure

''' <summary>
''' Rappresenta la singola riga del lotto caricato nella riga
''' </summary>
<Runtime.Serialization.DataContract()>
Public Structure PickingList_Row_Stock
    ''' <summary>
    ''' No Name or Order is set on these members, so each is written under its property name in
    ''' alphabetical order, and renaming a property changes the message clients must send. A row
    ''' sent without Key arrives as 0 instead of failing.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Key As Integer

    ''' <summary>
    ''' Kept as a String, so the serializer accepts any text here and no date format is enforced at
    ''' this level.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property LotDate As String

    ''' <summary>
    ''' Held as text, so lot codes pass through exactly as sent.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property LotNumber As String

    ''' <summary>
    ''' Decimal keeps the quantity exact. A message without this element leaves it at 0.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Quantity As Decimal

    ''' <summary>
    ''' A missing element leaves Site as Nothing, not an empty string.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Site As String

End Structure
