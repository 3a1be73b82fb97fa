' Defines the data-contract payloads for creating and modifying an activity report, each holding
' the report, an SVG signature, the signatory and a material list. ActivityReportMaterial builds
' its serialized form from a MaterialeRapportino record. It pairs the product and unit codes with
' values fetched through GetCodeValue on the supplied ODBC connection, so that connection must be
' usable while the constructor runs.
Imports System.Runtime.Serialization
Imports Newtonsoft.Json
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.Extensions

<DataContract>
Public Class CreateActivityReportObject
    <DataMember> Public report As ActivityReport
    <DataMember> Public SVGsignature As String
    <DataMember> Public signatory As String
    <DataMember> Public materials As List(Of ActivityReportMaterial)
End Class
<DataContract>
Public Class ModifyActivityReportObject
    <DataMember> Public report As ActivityReport
    <DataMember> Public SVGsignature As String
    <DataMember> Public signatory As String
    <DataMember> Public materials As List(Of ActivityReportMaterial)
End Class
<DataContract>
Public Class ActivityReportMaterial
    ''' <summary>
    ''' DataMember names give these fields lowercase keys when serialized, so the keys differ from
    ''' the field names.
    ''' </summary>
    <DataMember(Name:="key")> Public Key As Integer
    <DataMember(Name:="reportkey")> Public ReportKey As Integer
    <DataMember(Name:="material")> Public Material As String
    <DataMember(Name:="selectedqty")> Public SelectedQty As Decimal
    <DataMember(Name:="selectedum")> Public SelectedUM As String
    <DataMember(Name:="product")> Public Product As GenericCodeValue(Of String)?
    <DataMember(Name:="qty")> Public Qty As Decimal?
    <DataMember(Name:="um")> Public UM As GenericCodeValue(Of String)?

    Public Sub New(Mat As FunzioniRapportini.MaterialeRapportino, Utility As TelnoVan.TelnoVan, DBData As Odbc.OdbcConnection)
        Key = Mat.Chiave
        ReportKey = Mat.ChiaveRapportino
        Material = Mat.MaterialeInserito
        SelectedQty = Mat.QtaInserita
        SelectedUM = Mat.UMInserita
        ' A blank or whitespace-only product code yields Nothing and skips the database lookup
        ' against an_prod.
        Product = If(
            String.IsNullOrWhiteSpace(Mat.Prodotto),
            CType(Nothing, GenericCodeValue(Of String)?),
            New GenericCodeValue(Of String)(
                "" & Mat.Prodotto,
                CStr(Utility.GetCodeValue(DBData, "an_prod", Mat.Prodotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1))
            )
        )
        ' Qty follows the product, not its own value: Prodotto " " with Qta 5 gives Qty Nothing.
        Qty = If(String.IsNullOrWhiteSpace(Mat.Prodotto), CType(Nothing, Decimal?), Mat.Qta)
        ' The unit code is handled the same way as the product, but looked up in an_unitmisura.
        UM = If(
            String.IsNullOrWhiteSpace(Mat.UM),
            CType(Nothing, GenericCodeValue(Of String)?),
            New GenericCodeValue(Of String)(
                "" & Mat.UM,
                CStr(Utility.GetCodeValue(DBData, "an_unitmisura", Mat.UM, "CODICE", "DESCRIZIONE", True, Nothing, "", -1))
            )
        )
    End Sub

End Class
