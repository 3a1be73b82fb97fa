' Data contract for one picking list line: product, origin and destination sites and warehouses,
' requested and completed quantities, nested withdrawal, stock and barcode lists, and an error
' marker. Because it is a structure, copying a row copies only the list references, so the copies
' share the same lists.
Imports System.ServiceModel
Imports GestioneOrdiniProduzione
Imports PWKernel
Imports TelnoVan

<Runtime.Serialization.DataContract()>
Public Structure PickingList_Row
    <Runtime.Serialization.DataMember()>
    Public Property ID As String
    <Runtime.Serialization.DataMember()>
    Public Property Key As Integer
    <Runtime.Serialization.DataMember()>
    Public Property LotKey As Integer
    <Runtime.Serialization.DataMember()>
    Public Property LotNumberSuggested As Boolean
    <Runtime.Serialization.DataMember()>
    Public Property SiteSuggested As Boolean
    <Runtime.Serialization.DataMember()>
    Public Property OriginSiteCode As String
    <Runtime.Serialization.DataMember()>
    Public Property DestinationSiteCode As String
    <Runtime.Serialization.DataMember()>
    Public Property ProductCode As String
    <Runtime.Serialization.DataMember()>
    Public Property ProductDescription As String
    <Runtime.Serialization.DataMember()>
    Public Property OriginWarehouse As String
    <Runtime.Serialization.DataMember()>
    Public Property DestinationWarehouse As String
    ''' <summary>
    ''' Both quantities are Decimal, so fractional amounts in the row's UnitOfMeasure pass through
    ''' without rounding.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property Quantity As Decimal
    <Runtime.Serialization.DataMember()>
    Public Property CompletedQuantity As Decimal
    <Runtime.Serialization.DataMember()>
    Public Property UnitOfMeasure As String
    ''' <summary>
    ''' The list members are Nothing on a new row until assigned, so readers must handle a missing
    ''' list.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property WithdrawalsList As List(Of PickingList_Row_Withdrawal)
    <Runtime.Serialization.DataMember()>
    Public Property StocksList As List(Of PickingList_Row_Stock)
    <Runtime.Serialization.DataMember()>
    Public Property ErrorType As ErrorTypeRow
    <Runtime.Serialization.DataMember()>
    Public Property BarcodeList As List(Of AdditionalBarcode)
    <Runtime.Serialization.DataMember()>
    Public Property MandatoryLotCode As Boolean
    <Runtime.Serialization.DataMember()>
    Public Property QualityControl As Integer
    ''' <summary>
    ''' LastUpdate is carried as text, not a date, so its format is whatever the sender writes.
    ''' </summary>
    <Runtime.Serialization.DataMember()>
    Public Property LastUpdate As String
End Structure
