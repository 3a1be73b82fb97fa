' Defines the serializable shapes exchanged with the web service: order lines, stock availability
' replies, product master data and customer records with their addresses. Each is a DataContract
' structure with no behavior, so every property travels as a DataMember named after it. Unset
' fields arrive as type defaults: Nothing for strings, 0 for numbers and False for booleans.
' Nominee nests two Address values, so address data is carried inside the customer record itself.
Imports System.Runtime.Serialization

Namespace eCommerce

	''' <summary>
	''' A new OrderRow starts with Quantity, Price and all nine discounts at 0 and FreeSample False,
	''' and the serializer writes every one of them.
	''' </summary>
	<DataContract()> Public Structure OrderRow
		<DataMember()> Public Property Key As String
		<DataMember()> Public Property ProdCode As String
		<DataMember()> Public Property ProdDesc As String
		<DataMember()> Public Property Quantity As Decimal
		<DataMember()> Public Property Price As Decimal
		''' <summary>
		''' Disc1 through Disc9 are separate members rather than a collection, so each keeps its own
		''' name on the wire and a row holds at most nine.
		''' </summary>
		<DataMember()> Public Property Disc1 As Decimal
		<DataMember()> Public Property Disc2 As Decimal
		<DataMember()> Public Property Disc3 As Decimal
		<DataMember()> Public Property Disc4 As Decimal
		<DataMember()> Public Property Disc5 As Decimal
		<DataMember()> Public Property Disc6 As Decimal
		<DataMember()> Public Property Disc7 As Decimal
		<DataMember()> Public Property Disc8 As Decimal
		<DataMember()> Public Property Disc9 As Decimal
		<DataMember()> Public Property FreeSample As Boolean
	End Structure

	<DataContract()> Public Structure Availability
		<DataMember()> Public Property Availability As Decimal
		<DataMember()> Public Property AvailabilityDate As Integer
		''' <summary>
		''' Error is a Visual Basic keyword, so the brackets are needed to use it as a property
		''' name.
		''' </summary>
		<DataMember()> Public Property [Error] As Boolean
		<DataMember()> Public Property ErrorDesc As String
	End Structure

	''' <summary>
	''' Wire names come from the property names as written, so renaming any member, including
	''' ProductWeigth or CONAIWeigth, changes the contract clients see.
	''' </summary>
	<DataContract()> Public Structure ERPProduct
		<DataMember()> Public Property ProductID As String
		<DataMember()> Public Property ProductName As String
		<DataMember()> Public Property CategoryID As String
		<DataMember()> Public Property CategoryName As String
		<DataMember()> Public Property SubcategoryID As String
		<DataMember()> Public Property SubcategoryName As String
		<DataMember()> Public Property DiscontinuedProduct As String
		<DataMember()> Public Property UnitOfMeasure As String
		<DataMember()> Public Property ProductWeigth As Decimal
		<DataMember()> Public Property ProductLength As Decimal
		<DataMember()> Public Property ProductWidth As Decimal
		<DataMember()> Public Property ProductHeight As Decimal
		<DataMember()> Public Property ProductVolume As Decimal
		<DataMember()> Public Property ObsoleteProduct As Boolean
		<DataMember()> Public Property CustomTariffID As String
		<DataMember()> Public Property CustomTariffDesc As String
		<DataMember()> Public Property CONAIWeigth As Decimal
		<DataMember()> Public Property CONAI As Boolean
		<DataMember()> Public Property EANCode As String
		<DataMember()> Public Property RAE As UtilizzaRae
		<DataMember()> Public Property SupplierID As String
		<DataMember()> Public Property SupplierName As String
		<DataMember()> Public Property ITFCode As String
		<DataMember()> Public Property DiscontinuedTBD As String
		<DataMember()> Public Property ColorBoxWeigth As String
	End Structure

	<DataContract()> Public Structure Nominee
		<DataMember()> Public Property Code As String
		<DataMember()> Public Property Name As String
		<DataMember()> Public Property Surname As String
		<DataMember()> Public Property TAX_VATNumber As String
		<DataMember()> Public Property Email As String
		<DataMember()> Public Property Invoicing As Fatturazione
		<DataMember()> Public Property RecipientCode As String
		<DataMember()> Public Property PecEmail As String
		''' <summary>
		''' Address is a structure, so reading InvoiceAddress yields a copy, and the compiler
		''' rejects nominee.InvoiceAddress.City = "x"; replace the whole Address instead.
		''' </summary>
		<DataMember()> Public Property InvoiceAddress As Address
		<DataMember()> Public Property ShippingAddress As Address
	End Structure

	<DataContract()> Public Structure Address
		<DataMember()> Public Property Code As Integer
		<DataMember()> Public Property Address As String
		<DataMember()> Public Property City As String
		<DataMember()> Public Property Province As String
		<DataMember()> Public Property ZipCode As String
		<DataMember()> Public Property Phone As String
		<DataMember()> Public Property Nation As String
		<DataMember()> Public Property DeliveryNotes As String
	End Structure

End Namespace
