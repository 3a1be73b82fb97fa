' Stand-in for the Siberix report writer (Siberix.Graphics): fonts, colours, pens, brushes and images, only as the project uses them.
Namespace Siberix.Graphics

    <Flags> Public Enum FontStyle
        Regular = 0
        Bold = 1
        Italic = 2
        Underline = 4
    End Enum

    Public Enum DashStyle
        Solid
        Dot
    End Enum

    Public Class Font
        Public Property Name As String
        Public Property Size As Double
        Public Property Style As FontStyle
        Public Property Bold As Boolean
            Get
                Return (Style And FontStyle.Bold) <> 0
            End Get
            Set(value As Boolean)
                Style = If(value, Style Or FontStyle.Bold, Style And Not FontStyle.Bold)
            End Set
        End Property
        Public Property Italic As Boolean
            Get
                Return (Style And FontStyle.Italic) <> 0
            End Get
            Set(value As Boolean)
                Style = If(value, Style Or FontStyle.Italic, Style And Not FontStyle.Italic)
            End Set
        End Property
        Public Property Underline As Boolean
            Get
                Return (Style And FontStyle.Underline) <> 0
            End Get
            Set(value As Boolean)
                Style = If(value, Style Or FontStyle.Underline, Style And Not FontStyle.Underline)
            End Set
        End Property
        Public Sub New(name As String, size As Double, Optional style As FontStyle = FontStyle.Regular)
            Me.Name = name : Me.Size = size : Me.Style = style
        End Sub
        ''' <summary>A style given as a number, or a font read from a .ttf file (the path is kept; the PDF shows the text in the stand-in's font).</summary>
        Public Sub New(name As String, size As Double, styleOrFile As Object)
            Me.New(name, size)
            If TypeOf styleOrFile Is String Then File = CStr(styleOrFile) Else Style = CType(styleOrFile, FontStyle)
        End Sub
        Public Property File As String
    End Class

    Public Class Color
        Public Property R As Byte
        Public Property G As Byte
        Public Property B As Byte
        Public Sub New(r As Integer, g As Integer, b As Integer)
            Me.R = CByte(r) : Me.G = CByte(g) : Me.B = CByte(b)
        End Sub
        Public Sub New(c As System.Drawing.Color)
            Me.New(c.R, c.G, c.B)
        End Sub
        Public Shared ReadOnly Property Black As Color
            Get
                Return Colors.Black
            End Get
        End Property
    End Class

    Public NotInheritable Class Colors
        Public Shared ReadOnly Property Black As New Color(0, 0, 0)
        Public Shared ReadOnly Property White As New Color(255, 255, 255)
        Public Shared ReadOnly Property LightGray As New Color(211, 211, 211)
        Public Shared ReadOnly Property Bisque As New Color(255, 228, 196)
    End Class

    Public MustInherit Class Brush
    End Class

    Public Class SolidColorBrush
        Inherits Brush
        Public Property Color As Color
        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

    Public Class SolidBrush
        Inherits SolidColorBrush
        Public Sub New(color As Color)
            MyBase.New(color)
        End Sub
    End Class

    Public Class TextureBrush
        Inherits Brush
        Public Property Image As Image
        Public Property ScaleX As Double = 1
        Public Sub New(image As Image)
            Me.Image = image
        End Sub
    End Class

    Public NotInheritable Class Brushes
        Public Shared ReadOnly Property Black As New SolidColorBrush(Colors.Black)
        Public Shared ReadOnly Property White As New SolidColorBrush(Colors.White)
        Public Shared ReadOnly Property LightGray As New SolidColorBrush(Colors.LightGray)
        Public Shared ReadOnly Property Gray As New SolidColorBrush(New Color(128, 128, 128))
        Public Shared ReadOnly Property Navy As New SolidColorBrush(New Color(0, 0, 128))
        Public Shared ReadOnly Property DarkBlue As New SolidColorBrush(New Color(0, 0, 139))
        Public Shared ReadOnly Property Brown As New SolidColorBrush(New Color(165, 42, 42))
        Public Shared ReadOnly Property Red As New SolidColorBrush(New Color(255, 0, 0))
        Public Shared ReadOnly Property DarkRed As New SolidColorBrush(New Color(139, 0, 0))
        Public Shared ReadOnly Property DarkSlateGray As New SolidColorBrush(New Color(47, 79, 79))
    End Class

    Public Class Pen
        Public Property Color As Color
        Public Property DashStyle As DashStyle
        Public Sub New(color As Color, Optional dashStyle As DashStyle = DashStyle.Solid)
            Me.Color = color : Me.DashStyle = dashStyle
        End Sub
    End Class

    Public NotInheritable Class Pens
        Public Shared ReadOnly Property Black As New Pen(Colors.Black)
        Public Shared ReadOnly Property LightGray As New Pen(Colors.LightGray)
        Public Shared ReadOnly Property Gray As New Pen(New Color(128, 128, 128))
    End Class

    ''' <summary>An image kept as its encoded bytes (file contents, or PNG of a System.Drawing image).</summary>
    Public Class Image
        Friend ReadOnly Data As Byte()
        Public ReadOnly Property Preferences As New ImagePreferences
        Public Sub New(path As String)
            Data = IO.File.ReadAllBytes(path)
        End Sub
        Public Sub New(image As System.Drawing.Image)
            Using ms As New IO.MemoryStream
                image.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                Data = ms.ToArray()
            End Using
        End Sub

        Public Class ImagePreferences
            Public Property Compressor As Compressors.Compressor
        End Class

        Public NotInheritable Class Compressors
            Public MustInherit Class Compressor
            End Class
            Public Class FlateCompressor
                Inherits Compressor
            End Class
            Public Class JPEGCompressor
                Inherits Compressor
            End Class
        End Class
    End Class

End Namespace
