' Declares the serializable data structures that carry warehouse data: picking-list withdrawal and
' stock rows, inventories with their rows and photos, tag configuration, and batches of manual
' movements. The types hold no logic. An Inventory owns a list of Inventory_Row, and a
' MovementsList groups ManualHandlingItem and correction rows under one user. Because each type is
' a Structure, assigning one copies its scalar values, while any List property in the copy still
' points at the same list.
Imports System.Net.Http
Imports System.Runtime.Serialization

Namespace Warehouse
  ''' <summary>
  ''' Every property carries DataMember, so all of them are serialized, and DataContractSerializer
  ''' ignores a property added here without that attribute.
  ''' </summary>
  <DataContract()>
  Public Structure PickingList_Row_Withdrawal
    <DataMember()> Public Property ID As String
    <DataMember()> Public Property Key As Integer
    ''' <summary>
    ''' WDate, LotDate and LotExpDate are plain strings, so no date format is enforced or parsed
    ''' here and values pass through exactly as sent.
    ''' </summary>
    <DataMember()> Public Property WDate As String
    <DataMember()> Public Property Quantity As Decimal
    <DataMember()> Public Property OriginSite As String
    <DataMember()> Public Property DestinationSite As String
    <DataMember()> Public Property LotNumber As String
    <DataMember()> Public Property SerialLabelNumber As String
    <DataMember()> Public Property SerialCodeNumber As String
    <DataMember()> Public Property LotDate As String
    <DataMember()> Public Property LotExpDate As String
    <DataMember()> Public Property OriginWarehouse As String
    <DataMember()> Public Property DestinationWarehouse As String
    <DataMember()> Public Property ErrorType As ErrorTypeWithdrawal
    <DataMember()> Public Property UMWeight As String
    <DataMember()> Public Property Weight As Decimal
    <DataMember()> Public Property Pallet As Integer
    <DataMember()> Public Property Parcels As Integer
    <DataMember()> Public Property ChiaveLotto As Integer
    <DataMember()> Public Property ChiaveTestataLotto As Integer
    <DataMember()> Public Property ManualUpdate As Boolean
    <DataMember()> Public Property ComplaintCode As String
    <DataMember()> Public Property PalletCode As String
    <DataMember()> Public Property BoxCode As String
  End Structure

  <DataContract()>
  Public Structure PickingList_Row_Stock
    <DataMember()> Public Property Key As Integer
    <DataMember()> Public Property LotDate As String
    <DataMember()> Public Property LotNumber As String
    <DataMember()> Public Property Quantity As Decimal
    <DataMember()> Public Property Site As String
  End Structure

  <DataContract()>
  Public Structure Inventory
    ''' <summary>
    ''' Key is a String in Inventory but an Integer in the other structures, so the two cannot be
    ''' assigned to each other without conversion.
    ''' </summary>
    <DataMember()> Public Property Key As String
    <DataMember()> Public Property Warehouse As String
    <DataMember()> Public Property User As String
    ''' <summary>
    ''' A new Inventory has InventoryRows set to Nothing, because a Structure gets no default list
    ''' instance, so the list must be created before adding rows. An element read from this list is
    ''' a copy, so VB rejects setting one of its properties in place, and the whole element has to
    ''' be replaced instead.
    ''' </summary>
    <DataMember()> Public Property InventoryRows As List(Of Inventory_Row)
  End Structure

  <DataContract()>
  Public Structure Inventory_Row
    <DataMember()> Public Property LotNumber As String
    <DataMember()> Public Property ProductCode As String
    <DataMember()> Public Property Quantity As Decimal
    <DataMember()> Public Property Site As String
    <DataMember()> Public Property LabelNumber As Integer
    <DataMember()> Public Property CodeID As Integer
    <DataMember()> Public Property UM As String
    <DataMember()> Public Property ErrorCode As String
    ''' <summary>
    ''' Images is also Nothing until it is assigned, so check it before iterating.
    ''' </summary>
    <DataMember()> Public Property Images As List(Of InventoryItemPhoto)
  End Structure

  <DataContract()>
  Public Structure TagConfiguration
    <DataMember()> Public Property Key As Integer
    <DataMember()> Public Property ProductCode As String
    <DataMember()> Public Property Format As String
    <DataMember()> Public Property Printer As String
    <DataMember()> Public Property RequireEntity As Boolean
  End Structure

  <DataContract()>
  Public Structure MovementsList
    <DataMember()> Public Property User As String
    ''' <summary>
    ''' Either list stays Nothing on a new value, and likewise after deserialization if the sender
    ''' left that member out.
    ''' </summary>
    <DataMember()> Public Property ManualHandlingRows As List(Of ManualHandlingItem)
    <DataMember()> Public Property ManualCorrectionRows As List(Of ManualCorrectionItem)
  End Structure

  <DataContract()>
  Public Structure ManualHandlingItem
    <DataMember()> Public Property CodeID As Integer
    <DataMember()> Public Property LotNumber As String
    <DataMember()> Public Property ProductCode As String
    <DataMember()> Public Property EntityCode As String
    <DataMember()> Public Property Quantity As Decimal
    <DataMember()> Public Property OriginSite As String
    <DataMember()> Public Property DestinationSite As String
    <DataMember()> Public Property ExternalLot As String
    <DataMember()> Public Property ForceOperation As Boolean
    <DataMember()> Public Property WarehouseCode As String
  End Structure
End Namespace
