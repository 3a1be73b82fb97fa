''' <summary>
''' Pairs two strings, Campo and Valore, which the constructor fills together.
''' </summary>
Public Structure PreFiltro
    Dim Campo As String
    Dim Valore As String

    ''' <summary>
    ''' Creating it with New PreFiltro() instead leaves both fields Nothing.
    ''' </summary>
    Public Sub New(ByVal _Campo As String, ByVal _Valore As String)
        Campo = _Campo
        Valore = _Valore
    End Sub

End Structure
