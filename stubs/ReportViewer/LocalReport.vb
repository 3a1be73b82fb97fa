' Stand-in for Microsoft ReportViewer's local reports (Microsoft.Reporting.WebForms): LocalReport keeps the report path,
' parameters and data sources; Render("PDF") writes the parameters and the data rows, in order, to a PDF (through the
' Siberix stand-in and PDFsharp) without laying out the .rdlc, which need not exist.
Imports System.Collections.ObjectModel
Imports Siberix.Report

Namespace Microsoft.Reporting.WebForms

    Public Class ReportParameter
        Public Property Name As String
        Public ReadOnly Property Values As New Specialized.StringCollection
        Public Sub New(name As String, value As String)
            Me.Name = name
            Values.Add(value)
        End Sub
    End Class

    ''' <summary>
    ''' Only the name is kept here, while the real ReportParameterInfo also carries the parameter's
    ''' data type, prompt and values.
    ''' </summary>
    Public Class ReportParameterInfo
        Public Property Name As String
    End Class

    Public Class ReportParameterInfoCollection
        Inherits ReadOnlyCollection(Of ReportParameterInfo)
        Friend Sub New(list As IList(Of ReportParameterInfo))
            MyBase.New(list)
        End Sub
    End Class

    Public Class ReportDataSource
        Public Property Name As String
        Public Property Value As Object
        Public Sub New(name As String, value As Object)
            Me.Name = name : Me.Value = value
        End Sub
    End Class

    Public Class ReportDataSourceCollection
        Inherits Collection(Of ReportDataSource)
    End Class

    Public Class LocalReport
        Private ReadOnly Params As New List(Of ReportParameter)
        Public Property ReportPath As String
        Public Property EnableHyperlinks As Boolean
        Public Property EnableExternalImages As Boolean
        Public ReadOnly Property DataSources As New ReportDataSourceCollection

        ''' <summary>Sets (or replaces) one parameter.</summary>
        Public Sub SetParameters(parameter As ReportParameter)
            Params.RemoveAll(Function(p) String.Equals(p.Name, parameter.Name, StringComparison.OrdinalIgnoreCase))
            Params.Add(parameter)
        End Sub

        ''' <summary>The parameters the .rdlc at ReportPath declares; without that file, the parameters set so far.</summary>
        Public Function GetParameters() As ReportParameterInfoCollection
            Dim names As IEnumerable(Of String) = Params.Select(Function(p) p.Name)
            If IO.File.Exists(If(ReportPath, "")) Then
                names = Xml.Linq.XDocument.Load(ReportPath).Descendants().Where(Function(e) e.Name.LocalName = "ReportParameter").
                    Select(Function(e) CStr(e.Attribute("Name")))
            End If
            Return New ReportParameterInfoCollection(names.Select(Function(n) New ReportParameterInfo With {.Name = n}).ToList())
        End Function

        ''' <summary>
        ''' The body is empty, so nothing is processed again, unlike the real LocalReport.Refresh,
        ''' which processes the report again with its current data.
        ''' </summary>
        Public Sub Refresh()
        End Sub

        ''' <summary>PDF only: the report's name, its parameters, then each data source's rows as "column: value" lines.</summary>
        Public Function Render(format As String) As Byte()
            ' The real LocalReport also renders other formats, such as Excel, Word and Image; this
            ' stub throws NotSupportedException for any format name other than PDF, whatever its
            ' letter case.
            If Not String.Equals(format, "PDF", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Render: only PDF")
            Dim bold As New Text.Style(New Siberix.Graphics.Font("Arial", 11, Siberix.Graphics.FontStyle.Bold), Siberix.Graphics.Brushes.Black)
            Dim plain As New Text.Style(New Siberix.Graphics.Font("Arial", 8), Siberix.Graphics.Brushes.Black)
            Dim rep As New Report, sec = rep.AddSection()
            sec.AddText().AddContent(IO.Path.GetFileNameWithoutExtension(If(ReportPath, "Report")), bold)
            Dim t = sec.AddTable()
            For Each p In Params
                Dim r = t.AddRow()
                r.AddCell().AddText().AddContent(p.Name, plain)
                r.AddCell().AddText().AddContent(String.Join(", ", p.Values.Cast(Of String)()), plain)
            Next
            For Each ds In DataSources
                sec.AddText().AddContent(vbLf & ds.Name, bold)
                Dim dt = TryCast(ds.Value, DataTable)
                If dt Is Nothing AndAlso TypeOf ds.Value Is DataView Then dt = DirectCast(ds.Value, DataView).ToTable()
                If dt IsNot Nothing Then
                    For Each row As DataRow In dt.Rows
                        sec.AddText().AddContent(String.Join("  ", dt.Columns.Cast(Of DataColumn)().
                            Where(Function(c) Not IsDBNull(row(c)) AndAlso row(c).ToString() <> "").
                            Select(Function(c) c.ColumnName & ": " & row(c).ToString())), plain)
                    Next
                ElseIf TypeOf ds.Value Is IEnumerable Then
                    For Each item In DirectCast(ds.Value, IEnumerable)
                        sec.AddText().AddContent(item.ToString(), plain)
                    Next
                End If
            Next
            Using ms As New IO.MemoryStream
                rep.Publish(ms, FileFormat.Pdf)
                Return ms.ToArray()
            End Using
        End Function
    End Class

End Namespace
