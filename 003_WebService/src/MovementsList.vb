''' <summary>
''' Rappresenta una struttura di dati per la generazione della lista dei movimenti inseriti dall'app
''' </summary>
<Runtime.Serialization.DataContract()>
Public Structure MovementsList
    ''' <summary>
    ''' Indica l'utente che ha effettuato la selezione dei movimenti
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property User As String

    ''' <summary>
    ''' Lista delle operazioni di movimenti eseguite
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ManualHandlingRows As List(Of ManualHandlingItem)
    ''' <summary>
    ''' Lista delle rettifiche eseguite
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ManualCorrectionRows As List(Of ManualCorrectionItem)
End Structure

''' <summary>
''' Rappresenta una riga di movimento manuale
''' </summary>
<Runtime.Serialization.DataContract()>
Public Structure ManualHandlingItem
    ''' <summary>
    ''' An omitted CodeID arrives as 0, which cannot be told apart from a sent 0.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property CodeID As Integer
    <Runtime.Serialization.DataMember()>
    Public Property LotNumber As String

    <Runtime.Serialization.DataMember()>
    Public Property ProductCode As String

    <Runtime.Serialization.DataMember()>
    Public Property EntityCode As String

    ''' <summary>
    ''' No sign rule is applied here, so negative quantities deserialize unchanged.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Quantity As Decimal

    <Runtime.Serialization.DataMember()>
    Public Property OriginSite As String

    <Runtime.Serialization.DataMember()>
    Public Property DestinationSite As String

    <Runtime.Serialization.DataMember()>
    Public Property ExternalLot As String

    ''' <summary>
    ''' A message without this element leaves it False.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ForceOperation As Boolean

    <Runtime.Serialization.DataMember()>
    Public Property WarehouseCode As String

End Structure

''' <summary>
''' Rappresenta una singola riga di correzione
''' </summary>
<Runtime.Serialization.DataContract()>
Public Structure ManualCorrectionItem
    ''' <summary>
    ''' Rows taken from the parent list are copies of this Structure, so a modified row must be
    ''' written back by index.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property CodeID As Integer
    <Runtime.Serialization.DataMember()>
    Public Property LotNumber As String

    <Runtime.Serialization.DataMember()>
    Public Property ProductCode As String

    <Runtime.Serialization.DataMember()>
    Public Property Quantity As Decimal

    <Runtime.Serialization.DataMember()>
    Public Property OriginSite As String

    ''' <summary>
    ''' The property name is the element name in the message, so renaming it breaks every client
    ''' that sends it.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property ExternaLot As String

    ''' <summary>
    ''' False when the element is absent, like the other flags.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property WarehouseStockCorrection As Boolean

    <Runtime.Serialization.DataMember()>
    Public Property Warehouse As String

End Structure
