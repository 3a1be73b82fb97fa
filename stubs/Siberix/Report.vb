' Stand-in for the Siberix report writer (Siberix.Report and its Section, Table and Text namespaces): the object model the
' project builds (sections, headers, footers, containers, tables, texts, images); Publish writes it to PDF through PDFsharp.
Imports System.IO

Namespace Siberix.Report

    Public Enum FileFormat
        Pdf = 0
    End Enum

    Public Enum PageOrientation
        Portrait = 0
        Landscape = 1
        Vertical = 0
    End Enum

    ''' <summary>Near (0), centre (1), far (2) groups; the rest render as near.</summary>
    Public Enum Alignment
        Left = 0
        Near = 0
        Start = 0
        Begin = 0
        HLeft = 0
        HorizontalLeft = 0
        Top = 0
        Upper = 0
        Horizontal = 0
        Center = 1
        Centre = 1
        HCenter = 1
        HorizontalCenter = 1
        Middle = 1
        VCenter = 1
        VerticalMiddle = 1
        MiddleInside = 1
        LowerCenter = 1
        Around = 1
        Vertical = 1
        Right = 2
        Far = 2
        HorizontalRight = 2
        Bottom = 2
        VerticalBottom = 2
        Lower = 2
        Stretch = 3
    End Enum

    Public Enum HorizontalAlignment
        Left = 0
        Right = 2
    End Enum

    Public Enum VerticalAlignment
        Middle = 1
        Bottom = 2
    End Enum

    Public Class TextAlignment
        Public Property Horizontal As Alignment
        Public Property Vertical As Alignment
        Public Shared ReadOnly Property Left As TextAlignment
            Get
                Return New TextAlignment With {.Horizontal = Alignment.Left}
            End Get
        End Property
        Public Shared ReadOnly Property Center As TextAlignment
            Get
                Return New TextAlignment With {.Horizontal = Alignment.Center}
            End Get
        End Property
        Public Shared ReadOnly Property Right As TextAlignment
            Get
                Return New TextAlignment With {.Horizontal = Alignment.Right}
            End Get
        End Property
    End Class

    Public Class PageSize
        Public Property Width As Double
        Public Property Height As Double
        Public Sub New(width As Double, height As Double)
            Me.Width = width : Me.Height = height
        End Sub
    End Class

    Public NotInheritable Class PageSizes
        Public Shared ReadOnly Property A4 As PageSize
            Get
                Return New PageSize(595, 842)
            End Get
        End Property
        Public Shared ReadOnly Property A5 As PageSize
            Get
                Return New PageSize(420, 595)
            End Get
        End Property
    End Class

    ''' <summary>A width in points, or a percentage of the width available.</summary>
    Public MustInherit Class WidthValue
        Friend ReadOnly Value As Double
        Protected Sub New(value As Double)
            Me.Value = value
        End Sub
        Friend MustOverride Function Resolve(available As Double) As Double
    End Class
    Public Class FixedWidth
        Inherits WidthValue
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
        Friend Overrides Function Resolve(available As Double) As Double
            Return Value
        End Function
    End Class
    Public Class RelativeWidth
        Inherits WidthValue
        Public Sub New(percent As Double)
            MyBase.New(percent)
        End Sub
        Friend Overrides Function Resolve(available As Double) As Double
            Return available * Value / 100
        End Function
    End Class

    ''' <summary>As wide as the space available.</summary>
    Public Class AutoWidth
        Inherits WidthValue
        Public Sub New()
            MyBase.New(100)
        End Sub
        Friend Overrides Function Resolve(available As Double) As Double
            Return available
        End Function
    End Class

    Public MustInherit Class HeightValue
        Friend ReadOnly Value As Double
        Protected Sub New(value As Double)
            Me.Value = value
        End Sub
    End Class
    Public Class FixedHeight
        Inherits HeightValue
        Public Sub New(value As Double)
            MyBase.New(value)
        End Sub
    End Class
    ''' <summary>A height as a percentage; the PDF flow takes no height from it.</summary>
    Public Class RelativeHeight
        Inherits HeightValue
        Public Sub New(percent As Double)
            MyBase.New(percent)
        End Sub
    End Class

    Public Class Border
        Public Property Pen As Graphics.Pen
        Public Sub New(pen As Graphics.Pen)
            Me.Pen = pen
        End Sub
    End Class

    ''' <summary>
    ''' In this stub the pens set here are only stored: no border line reaches the PDF, unlike
    ''' Siberix, which draws them around pages, tables, cells and texts.
    ''' </summary>
    Public Class Borders
        Public Property Top As Border
        Public Property Bottom As Border
        Public Property Left As Border
        Public Property Right As Border
        Public Sub New()
        End Sub
        Public Sub New(pen As Graphics.Pen)
            All = New Border(pen)
        End Sub
        Public WriteOnly Property All As Border
            Set(value As Border)
                Top = value : Bottom = value : Left = value : Right = value
            End Set
        End Property
        ''' <summary>The left and right edges.</summary>
        Public WriteOnly Property Vertical As Border
            Set(value As Border)
                Left = value : Right = value
            End Set
        End Property
        ''' <summary>The top and bottom edges.</summary>
        Public WriteOnly Property Horizontal As Border
            Set(value As Border)
                Top = value : Bottom = value
            End Set
        End Property
    End Class

    ''' <summary>Spacings and paddings of a block, in points.</summary>
    Public MustInherit Class Insets
        Public Property Top As Double
        Public Property Bottom As Double
        Public Property Left As Double
        Public Property Right As Double
        Public WriteOnly Property All As Double
            Set(value As Double)
                Top = value : Bottom = value : Left = value : Right = value
            End Set
        End Property
        Public WriteOnly Property Vertical As Double
            Set(value As Double)
                Top = value : Bottom = value
            End Set
        End Property
        Public WriteOnly Property Horizontal As Double
            Set(value As Double)
                Left = value : Right = value
            End Set
        End Property
    End Class

    Public Class Spacings
        Inherits Insets
        Public Sub New(Optional all As Double = 0)
            Me.All = all
        End Sub
    End Class

    Public Class Paddings
        Inherits Insets
        Public Sub New(Optional all As Double = 0)
            Me.All = all
        End Sub
    End Class

    ''' <summary>
    ''' The brush is only stored in this stub and no background is painted, unlike Siberix, which
    ''' fills the page or cell with it.
    ''' </summary>
    Public Class Background
        Public Property Brush As Graphics.Brush
        Public Sub New(Optional brush As Graphics.Brush = Nothing)
            Me.Brush = brush
        End Sub
    End Class

    ''' <summary>A child of a container, with the position it was added at (NaN when it flows).</summary>
    Friend Class Placed
        Public Item As Object, X As Double, Y As Double
    End Class

    Public Class IContainer
        Friend ReadOnly Items As New List(Of Placed)
        Friend Function Add(Of T)(item As T, x As Double, y As Double) As T
            Items.Add(New Placed With {.Item = item, .X = x, .Y = y})
            Return item
        End Function
        Public Function AddText(Optional x As Double = Double.NaN, Optional y As Double = Double.NaN) As Text.IText
            Return Add(New Text.IText, x, y)
        End Function
        Public Function AddTable(Optional x As Double = Double.NaN, Optional y As Double = Double.NaN) As Table.ITable
            Return Add(New Table.ITable, x, y)
        End Function
        Public Function AddImage(image As Graphics.Image, Optional x As Double = Double.NaN, Optional y As Double = Double.NaN) As IImage
            Return Add(New IImage(image), x, y)
        End Function
        Public Function AddGroup() As IGroup
            Return Add(New IGroup, Double.NaN, Double.NaN)
        End Function
    End Class

    Public Class IGroup
        Inherits IContainer
        Public Property Height As HeightValue
        Public Function AddStretcher() As IStretcher
            Return Add(New IStretcher, Double.NaN, Double.NaN)
        End Function
    End Class

    Public Class IStretcher
        Public Property Clearance As Double
    End Class

    Public Class IImage
        Friend ReadOnly Image As Graphics.Image
        Public Property Width As WidthValue
        Public Property Height As HeightValue
        Friend Sub New(image As Graphics.Image)
            Me.Image = image
        End Sub
    End Class

    Public Class Report
        Friend ReadOnly Sections As New List(Of Section.ISection)
        ''' <summary>Lets Report.Alignment.X and Report.TextAlignment.X name the alignments where Siberix.Report is imported.</summary>
        Public Shared ReadOnly Property Alignment As Alignment
        Public Shared ReadOnly Property TextAlignment As New TextAlignment
        Public Function AddSection() As Section.ISection
            Dim s As New Section.ISection
            Sections.Add(s)
            Return s
        End Function
        Public Sub Publish(path As String, Optional format As FileFormat = FileFormat.Pdf)
            Using fs As New FileStream(path, FileMode.Create, FileAccess.Write)
                Publish(fs, format)
            End Using
        End Sub
        Public Sub Publish(stream As Stream, Optional format As FileFormat = FileFormat.Pdf)
            PdfRenderer.Write(Me, stream)
        End Sub
    End Class

End Namespace

Namespace Siberix.Report.Section

    Public Class ISection
        Inherits IContainer
        Public Property PageSize As PageSize = PageSizes.A4
        Public Property PageOrientation As PageOrientation
        Public Property PagePaddings As New Paddings(30)
        Public Property PageBorders As New Borders
        Public Property PageBackground As Background
        Public Property PageNumbering As PageNumbering
        Friend Header As IHeader, Footer As IFooter
        Public Function AddHeader() As IHeader
            Header = New IHeader
            Return Header
        End Function
        Public Function AddFooter() As IFooter
            Footer = New IFooter
            Return Footer
        End Function
        Public Function AddContainer(name As String) As IContainer
            Return Add(New IContainer, Double.NaN, Double.NaN)
        End Function
    End Class

    Public Class IHeader
        Inherits IContainer
        Public Property Repeat As Boolean
        Public Property Height As Double
    End Class

    Public Class IFooter
        Inherits IContainer
        Public Property Repeat As Boolean
        Public Property Height As Double
    End Class

    Public Class PageNumbering
        Public Property Template As String = "{0}"
        Public Property Style As Text.Style
        Public Property OffsetY As Double
        Public Property [Continue] As Boolean
        Public Property SkipFirst As Boolean
    End Class

End Namespace

Namespace Siberix.Report.Table

    Public Class ITable
        Friend ReadOnly Rows As New List(Of IRow)
        Public Property Width As WidthValue
        Public Property Height As HeightValue
        Public Property Borders As New Borders
        Public Property Spacings As New Spacings
        Public Property Paddings As New Paddings
        Public Property KeepSolid As Boolean
        Public Property Stretch As Boolean
        Public ReadOnly Property Header As New IHeader
        Public ReadOnly Property Footer As New IFooter
        Public ReadOnly Property Divider As New IDivider
        Public Function AddRow() As IRow
            Dim r As New IRow
            Rows.Add(r)
            Return r
        End Function
    End Class

    Public NotInheritable Class ReportConstants
        Public Enum Alignment
            Left = 0
            Top = 0
            Center = 1
            Middle = 1
            Right = 2
            Bottom = 2
        End Enum
    End Class

    ''' <summary>The table's header and footer rows stand in a module: where Siberix.Report.Section is imported too, a bare
    ''' IHeader/IFooter then means the section's; Siberix.Report.Table.IHeader still names these.</summary>
    Public Module TableRows
        Public Class IHeader
            Inherits IRow
            Public Property Repeat As Boolean
        End Class
        Public Class IFooter
            Inherits IHeader
        End Class
    End Module

    ''' <summary>The row a table shows at the foot of a page where it breaks across pages.</summary>
    Public Class IDivider
        Inherits IRow
        Public Property Inner As Boolean
    End Class

    Public Class IRow
        Friend ReadOnly Cells As New List(Of ICell)
        Public Property Height As HeightValue
        Public Property KeepSolid As Boolean
        Public Property Spacings As New Spacings
        Public Function AddCell() As ICell
            Dim c As New ICell
            Cells.Add(c)
            Return c
        End Function
    End Class

    Public Class ICell
        Inherits IContainer
        Public Property Width As WidthValue
        Public Property Height As HeightValue
        Public Property Alignment As New TextAlignment
        Public Property Borders As New Borders
        Public Property Paddings As New Paddings
        Public Property Spacings As New Spacings
        Public Property Background As New Background
    End Class

End Namespace

Namespace Siberix.Report.Text

    Public Class Style
        Public Property Font As Graphics.Font
        Public Property Brush As Graphics.Brush
        Public Sub New(font As Graphics.Font, brush As Graphics.Brush)
            Me.Font = font : Me.Brush = brush
        End Sub
    End Class

    Public Class IText
        Friend ReadOnly Contents As New List(Of KeyValuePair(Of String, Style))
        Public Property Style As Style
        Public Property Alignment As New TextAlignment
        Public Property Width As WidthValue
        Public Property Spacings As New Spacings
        Public Property Paddings As New Paddings
        Public Property Borders As New Borders
        Public Property KeepSolid As Boolean
        Public Sub AddContent(content As String, Optional style As Style = Nothing)
            Contents.Add(New KeyValuePair(Of String, Style)(content, style))
        End Sub
        ''' <summary>Rich content is kept as its plain text: markup tags are dropped.</summary>
        Public Sub AddRichContent(content As String)
            Dim s = System.Text.RegularExpressions.Regex.Replace(If(content, ""), "<br\s*/?>|</p>", vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            AddContent(System.Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(s, "<[^>]+>", "")))
        End Sub
    End Class

End Namespace
