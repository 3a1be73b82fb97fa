''' <summary>
''' A Parser preset to accept "_" as a variable-name modifier, as in "_ROI".
''' </summary>
Public Class IndiciBilancioParser
    Inherits Parser

    Public Sub New()
        MyBase.New(New HashSet(Of Char) From {"_"c})
    End Sub

End Class
