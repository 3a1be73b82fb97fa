' Binary arithmetic node: the constructor turns the operator symbol into an Operazioni value, and
' Display draws the left child on a "├─" branch and the right child on a "└─" branch, with the
' operator symbol between them.
Namespace AST
Public Class OPERAZIONE
    Inherits NODE

    Public Left As NODE
    Public Right As NODE
    Public ReadOnly Op As Operazioni

    Public Sub New(_Left As NODE, _Operation As String, _Right As NODE)
        Left = _Left
        Right = _Right
        ' Only the four symbols "+", "-", "*" and "/" are accepted; any other string throws, so
        ' callers must pass exactly one of them.
        Select Case _Operation
            Case "+"
                Op = Operazioni.Somma
            Case "-"
                Op = Operazioni.Sottrazione
            Case "*"
                Op = Operazioni.Moltiplicazione
            Case "/"
                Op = Operazioni.Divisione
            Case Else : Throw New Exception("Operazione non valida '" & _Operation & "'")
        End Select
    End Sub

    Public Overrides Function Display(Optional Prefisso As String = "") As String
        Dim SpazioPrefisso As String = CreaSpazioPrefisso(Prefisso)
        ' Maps back to a display symbol, using × and ÷ rather than the input characters; an
        ' unmapped value gives an empty string.
        Dim GetChar As Func(Of Operazioni, String) = Function(operation As Operazioni) As String
                                                         Select Case operation
                                                             Case Operazioni.Somma : Return "+"
                                                             Case Operazioni.Sottrazione : Return "-"
                                                             Case Operazioni.Moltiplicazione : Return "×"
                                                             Case Operazioni.Divisione : Return "÷"
                                                         End Select
                                                         Return ""
                                                     End Function

        ' Unlike NEGAZIONE, the result ends after the right child with no trailing newline.
        Return Prefisso & " Operazione " & GetChar(Op) & Environment.NewLine &
            SpazioPrefisso & "  │" & Environment.NewLine &
            Left.Display(SpazioPrefisso & "  ├─") & Environment.NewLine &
            SpazioPrefisso & "  " & GetChar(Op) & Environment.NewLine &
            Right.Display(SpazioPrefisso & "  └─")
    End Function

End Class
End Namespace
