'Origine dei documenti passata come campo ai job (es. TransferToContabilita): documenti del programma o importati.
Public Enum Documento
    Interno = 0
    Esterno = 1
End Enum
