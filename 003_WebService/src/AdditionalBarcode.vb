''' <summary>
''' Carries one extra barcode string for a picking list row's BarcodeList.
''' </summary>
Public Structure AdditionalBarcode
    <Runtime.Serialization.DataMember()>
    Public Property Barcode As String
End Structure
