' Leaf node for a numeric literal; Display shows it with three decimals in the current culture,
' e.g. 2.5 as "2.500" under en-US.
Namespace AST
Public Class NUMERO
    Inherits NODE

    Public ReadOnly Val As Decimal

    Public Sub New(_Value As Decimal)
        Val = _Value
    End Sub

    Public Overrides Function Display(Optional Prefisso As String = "") As String
        Return Prefisso & " Numero: " & Val.ToString("N3")
    End Function

End Class
End Namespace
