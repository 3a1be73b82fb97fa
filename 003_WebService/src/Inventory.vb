''' <summary>
''' Rappresenta lo strumento che l'utente può utilizzare per inventariare
''' un determinato prodotto in caso di inventario
''' </summary>
<Runtime.Serialization.DataContract()>
Public Structure Inventory
    ''' <summary>
    ''' Inventory_Row is a Structure, so a row read from this list is a copy, and a changed row must
    ''' be written back at its index. The list is Nothing when the message omits it.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property InventoryRows As List(Of Inventory_Row)

    <Runtime.Serialization.DataMember()>
    Public Property Warehouse As String
    <Runtime.Serialization.DataMember()>
    Public Property User As String

End Structure

<Runtime.Serialization.DataContract()>
Public Structure Inventory_Row

    ''' <summary>
    ''' Numero di lotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property LotNumber As String
    ''' <summary>
    ''' Codice Prodotto
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ProductCode As String
    ''' <summary>
    ''' Quantita del prodotto caricata in inventario come esistente nelle casse
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Quantity As Decimal
    ''' <summary>
    ''' Codice Sito
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Site As String
    ''' <summary>
    ''' Arrives as 0 when the element is absent.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property LabelNumber As Integer
    <Runtime.Serialization.DataMember()>
    Public Property CodeID As Integer

    <Runtime.Serialization.DataMember()>
    Public Property UM As String

    <Runtime.Serialization.DataMember()>
    Public Property ErrorCode As String

    ''' <summary>
    ''' Nothing when the client sends no photos, so check it before iterating.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Images As List(Of InventoryItemPhoto)

End Structure
