''' <summary>
''' Values run 0 to 2 in Low, Ok, High order; unset reads Low.
''' </summary>
Public Enum AngleStatus
    Low = 0
    Ok = 1
    High = 2
End Enum
