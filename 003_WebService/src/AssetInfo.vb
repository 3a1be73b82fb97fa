Imports System.Runtime.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Asset information
''' </summary>
<DataContract>
Public Structure AssetInfo

  ''' <summary>
  ''' Get or sets product code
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


  ''' <summary>
  ''' Gets or sets employee
  ''' </summary>
  <DataMember>
  Public Property Employee As String

  ''' <summary>
  ''' Gets or sets operation type
  ''' </summary>
  <DataMember>
  Public Property OperationType As OperationType

End Structure
