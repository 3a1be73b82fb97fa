' The four arithmetic operations a binary node can carry.
Namespace AST
Public Enum Operazioni
    Somma
    Sottrazione
    Moltiplicazione
    Divisione
End Enum
End Namespace
