' Unary minus node over one child; Display prints its header, then the child on a "└─" branch and
' a trailing newline.
Namespace AST
Public Class NEGAZIONE
    Inherits NODE

    Public Exp As NODE

    Public Sub New(_Expression As NODE)
        Exp = _Expression
    End Sub

    Public Overrides Function Display(Optional Prefisso As String = "") As String
        Return Prefisso & " Negazione" & Environment.NewLine & Exp.Display(CreaSpazioPrefisso(Prefisso) & "  └─") & Environment.NewLine
    End Function

End Class
End Namespace
