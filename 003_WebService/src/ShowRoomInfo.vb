Imports System.Runtime.Serialization
Imports Newtonsoft.Json
''' <summary>
''' Show Room Info
''' </summary>
<DataContract>
Public Structure ShowRoomInfo

  ''' <summary>
  ''' Gets or sets showroom code
  ''' </summary>
  <DataMember>
  Public Property Code As String
  ''' <summary>
  ''' Gets or sets showroom description
  ''' </summary>
  <DataMember>
  Public Property Description As String

  ''' <summary>
  ''' Gets or Sets Weight of job in show room
  ''' </summary>
  <DataMember>
  Public Property Weight As Decimal

  ''' <summary>
  ''' Gets or Sets Size of job in show room (Lenght)
  ''' </summary>
  <DataMember>
  Public Property SizeLength As Decimal

  ''' <summary>
  ''' Gets or Sets Size of job in show room (Width)
  ''' </summary>
  <DataMember>
  Public Property SizeWidth As Decimal

  ''' <summary>
  ''' Gets or Sets Size of job in show room (Height)
  ''' </summary>
  <DataMember>
  Public Property SizeHeight As Decimal

  ''' <summary>
  ''' Gets or sets Lenght of box
  ''' </summary>
  <DataMember>
  Public Property BoxSizeLength As Decimal

  ''' <summary>
  ''' Gets or sets Width of Box 
  ''' </summary>
  <DataMember>
  Public Property BoxSizeWidth As Decimal

  ''' <summary>
  ''' Gets or sets Height of Box
  ''' </summary>
  <DataMember>
  Public Property BoxSizeHeight As Decimal

  ''' <summary>
  ''' Gets or sets Weight of Box
  ''' </summary>
  <DataMember>
  Public Property BoxWeight As Decimal

  ''' <summary>
  ''' Years in showroom 
  ''' </summary>
  <DataMember>
  Public Property Year As Integer

  ''' <summary>
  ''' Gets or sets made in
  ''' </summary>
  <DataMember>
  Public Property MadeIn As String

  ''' <summary>
  ''' Gets or sets description made in
  ''' </summary>
  <DataMember>
  Public Property MadeInDescription As String

  ''' <summary>
  ''' Images Sources
  ''' </summary>
  <DataMember>
  Public Property Images As List(Of String)


End Structure
