' Stand-in for the ASP.NET chart control (System.Web.UI.DataVisualization.Charting, assembly System.Web.DataVisualization),
' which Mono lacks. It keeps the series, points, areas and border the code sets and draws no chart: SaveImage
' writes a plain PNG of the chart's size (32 bpp, white, with its border line), which the scrap reports put in their PDF.
Namespace System.Web.UI.DataVisualization.Charting

    Public Enum SeriesChartType
        Line
        Pie
    End Enum

    Public Enum ChartValueType
        [Double]
        [String]
    End Enum

    Public Enum ChartDashStyle
        Solid
    End Enum

    Public Enum DateTimeIntervalType
        Number
    End Enum

    Public Enum ChartImageFormat
        Png
    End Enum

    Public Class DataPoint
        Public Property AxisLabel As String = ""
        Public Property XValue As Double
        Public Property YValue As Double

        Public Sub SetValueXY(xValue As Double, yValue As Double)
            Me.XValue = xValue
            Me.YValue = yValue
        End Sub

        Public Sub SetValueY(yValue As Double)
            Me.YValue = yValue
        End Sub
    End Class

    Public Class Series
        Public Property Name As String = ""
        Public Property ChartType As SeriesChartType
        Public Property XValueType As ChartValueType
        Public Property YValueType As ChartValueType
        Public Property Color As System.Drawing.Color
        Public ReadOnly Property Points As New List(Of DataPoint)
    End Class

    ''' <summary>The grid lines and tick marks of an axis.</summary>
    Public Class Grid
        Public Property LineColor As System.Drawing.Color
        Public Property LineDashStyle As ChartDashStyle
        Public Property LineWidth As Integer = 1
        Public Property IntervalOffset As Double
    End Class

    Public Class Axis
        Public ReadOnly Property MajorGrid As New Grid
        Public ReadOnly Property MajorTickMark As New Grid
        Public Property Minimum As Double
        Public Property Maximum As Double
        Public Property Interval As Double
        Public Property IntervalType As DateTimeIntervalType
        Public Property IsLabelAutoFit As Boolean
    End Class

    Public Class ChartArea
        Public ReadOnly Property AxisX As New Axis
        Public ReadOnly Property AxisY As New Axis
    End Class

    Public Class Chart
        Implements IDisposable

        Public Property ID As String = ""
        Public Property Width As Integer
        Public Property Height As Integer
        Public ReadOnly Property Series As New List(Of Series)
        Public ReadOnly Property ChartAreas As New List(Of ChartArea)
        Public Property BorderlineColor As System.Drawing.Color
        Public Property BorderlineDashStyle As ChartDashStyle
        Public Property BorderlineWidth As Integer

        ''' <summary>A white 32 bpp PNG of Width x Height pixels with the border line, at imageFileName.</summary>
        Public Sub SaveImage(imageFileName As String, format As ChartImageFormat)
            Using Immagine As New System.Drawing.Bitmap(Width, Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                Using G = System.Drawing.Graphics.FromImage(Immagine)
                    G.Clear(System.Drawing.Color.White)
                    If BorderlineWidth > 0 Then
                        Using Penna As New System.Drawing.Pen(BorderlineColor, BorderlineWidth)
                            G.DrawRectangle(Penna, 0, 0, Width - 1, Height - 1)
                        End Using
                    End If
                End Using
                Immagine.Save(imageFileName, System.Drawing.Imaging.ImageFormat.Png)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
