' Four arithmetic operations with fixed integer values, zero through three.
Namespace AST
    Public Enum Operazioni
        Somma = 0
        Sottrazione = 1
        Moltiplicazione = 2
        Divisione = 3
    End Enum
End Namespace
