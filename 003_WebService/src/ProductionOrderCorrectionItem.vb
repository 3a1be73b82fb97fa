Imports System.Runtime.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Production order item used to make a correction
''' </summary>
<DataContract>
Public Structure ProductionOrderCorrectionItem

  ''' <summary>
  ''' Gets or sets codeID
  ''' </summary>
  <DataMember>
  Public Property CodeID As Integer

  ''' <summary>
  ''' Gets or sets OrderNumber
  ''' </summary>
  <DataMember>
  Public Property OrderNumber As String

  ''' <summary>
  ''' Gets or sets product code
  ''' </summary>
  <DataMember>
  Public Property ProductCode As String

  ''' <summary>
  ''' Gets or sets lot number
  ''' </summary>
  <DataMember>
  Public Property LotNumber As String

  ''' <summary>
  ''' Gets or sets quantity
  ''' </summary>
  <DataMember>
  Public Property Quantity As Decimal

  ''' <summary>
  ''' Gets or sets site
  ''' </summary>
  <DataMember>
  Public Property Site As String

  ''' <summary>
  ''' Gets or sets warehouse
  ''' </summary>
  <DataMember>
  Public Property Warehouse As String

End Structure
