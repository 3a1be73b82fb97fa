' Abstract base for tree nodes that render themselves as indented text.
Namespace AST
Public MustInherit Class NODE

    ''' <summary>
    ''' Turns a parent's branch marker into plain indentation for its children, e.g. "  ├─" becomes
    ''' "  │ " and "  └─" becomes four spaces.
    ''' </summary>
    Protected Friend Shared Function CreaSpazioPrefisso(ByRef Str As String) As String
        Return Str.Replace("├", "│").Replace("─", " ").Replace("└", " ")
    End Function

    Public MustOverride Function Display(Optional Prefisso As String = "") As String

End Class
End Namespace
