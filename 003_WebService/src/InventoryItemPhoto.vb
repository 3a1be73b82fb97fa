Imports System.Runtime.Serialization
Imports Newtonsoft.Json
''' <summary>
''' Photo taken during inventory. As a structure, assigning it copies every field, and only members
''' marked DataMember are serialized with the contract.
''' </summary>
<DataContract>
Public Structure InventoryItemPhoto

  ''' <summary>
  ''' Gets or sets CodeID
  ''' </summary>
  <DataMember>
  Public Property CodeID As String

  ''' <summary>
  ''' Gets or sets inventory id
  ''' </summary>
  <DataMember>
  Public Property inventoryID As String

  ''' <summary>
  ''' Gets or sets image name
  ''' </summary>
  <DataMember>
  Public Property Image As String

  ''' <summary>
  ''' Gets or sets image date, on integer format yyyymmdd
  ''' </summary>
  <DataMember>
  Public Property ImageDate As Int32

  ''' <summary>
  ''' Gets or sets User login
  ''' </summary>
  <DataMember>
  Public Property User As String

End Structure
