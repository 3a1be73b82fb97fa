' Stand-in for the OnBarcode barcode generator (OnBarcode.Barcode): Linear, QRCode and DataMatrix with the properties the
' project sets; the symbols are encoded by ZXing.Net and drawn as System.Drawing bitmaps.
Imports ZXing

Namespace OnBarcode.Barcode

    Public Enum BarcodeType
        CODE128
        CODE39EX
    End Enum

    Public Enum UnitOfMeasure
        PIXEL
        MM
        CM
    End Enum

    ''' <summary>What the three symbol kinds share: data, sizes (in UOM) and the drawing through ZXing.</summary>
    Public MustInherit Class BarcodeBase
        Public Property Data As String = ""
        Public Property UOM As UnitOfMeasure = UnitOfMeasure.PIXEL
        ''' <summary>Whole image width and height; 0 lets the symbol take its own size.</summary>
        Public Property BarcodeWidth As Single
        Public Property BarcodeHeight As Single
        ''' <summary>Module (narrow bar) width and bar height.</summary>
        Public Property X As Single = 1
        Public Property Y As Single = 60
        Public Property ShowText As Boolean = True

        Protected MustOverride ReadOnly Property Format As BarcodeFormat

        Private Function Pixels(v As Single) As Integer
            Select Case UOM
                Case UnitOfMeasure.MM : Return CInt(v * 96 / 25.4)
                Case UnitOfMeasure.CM : Return CInt(v * 96 / 2.54)
                Case Else : Return CInt(v)
            End Select
        End Function

        Public Function drawBarcode() As System.Drawing.Bitmap
            Dim w As New BarcodeWriter With {.Format = Format}
            w.Options.Margin = 4
            w.Options.PureBarcode = Not ShowText OrElse Format = BarcodeFormat.QR_CODE OrElse Format = BarcodeFormat.DATA_MATRIX
            If Format = BarcodeFormat.QR_CODE OrElse Format = BarcodeFormat.DATA_MATRIX Then
                w.Options.Width = If(BarcodeWidth > 0, Pixels(BarcodeWidth), 150) : w.Options.Height = w.Options.Width
            Else
                w.Options.Width = Math.Max(Pixels(BarcodeWidth), 0)
                w.Options.Height = Math.Max(If(BarcodeHeight > 0, Pixels(BarcodeHeight), Pixels(Y)), 20)
            End If
            Return w.Write(If(Data, ""))
        End Function

        ''' <summary>The drawn symbol as PNG bytes.</summary>
        Public Function drawBarcodeAsBytes() As Byte()
            Using bmp = drawBarcode(), ms As New IO.MemoryStream
                bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                Return ms.ToArray()
            End Using
        End Function
    End Class

    Public Class Linear
        Inherits BarcodeBase
        Public Property Type As BarcodeType = BarcodeType.CODE128
        Protected Overrides ReadOnly Property Format As BarcodeFormat
            Get
                Return If(Type = BarcodeType.CODE39EX, BarcodeFormat.CODE_39, BarcodeFormat.CODE_128)
            End Get
        End Property
    End Class

    Public Class QRCode
        Inherits BarcodeBase
        Protected Overrides ReadOnly Property Format As BarcodeFormat
            Get
                Return BarcodeFormat.QR_CODE
            End Get
        End Property
    End Class

    Public Class DataMatrix
        Inherits BarcodeBase
        Protected Overrides ReadOnly Property Format As BarcodeFormat
            Get
                Return BarcodeFormat.DATA_MATRIX
            End Get
        End Property
    End Class

End Namespace
