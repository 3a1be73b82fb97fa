' A data contract that carries an activity report together with its SVG signature text, the
' signatory's name and the materials list.
Imports System.Runtime.Serialization
Namespace ActivityReport
<DataContract>
Public Class ModifyActivityReportObject
    <DataMember>
    Public report As ActivityReport
    <DataMember>
    Public SVGsignature As String
    <DataMember>
    Public signatory As String
    <DataMember>
    Public materials As List(Of ActivityReportMaterial)

End Class
End Namespace
