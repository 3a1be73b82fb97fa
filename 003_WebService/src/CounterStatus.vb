''' <summary>
''' Three members numbered 0 to 2; an unset value reads Other.
''' </summary>
Public Enum CounterStatus
    Other = 0
    ChXYCntOK = 1
    OKCounterNotUsed = 2
End Enum
