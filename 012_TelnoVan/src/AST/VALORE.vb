' Leaf node for a named variable, storing the name and any leading modifier character; Display
' shows e.g. " Valore: 'ROI' {_}".
Namespace AST
Public Class VALORE
    Inherits NODE

    Public ReadOnly Str As String
    Public ReadOnly Modifier As String

    Public Sub New(_str As String, _modifier As String)
        Str = _str
        Modifier = _modifier
    End Sub

    Public Overrides Function Display(Optional Prefisso As String = "") As String
        Return Prefisso & " Valore: '" & Str & "' {" & Modifier & "}"
    End Function

End Class
End Namespace
