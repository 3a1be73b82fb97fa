' Holds status and unit codes for tightening results. Torque and angle are Low, Ok or High, power
' and overall tightening are NOk or Ok, and torque units are numbered codes.
Namespace ProductionOrder

    Public Enum TorqueStatus
        Low = 0
        Ok = 1
        High = 2
    End Enum
    Public Enum AngleStatus
        Low = 0
        Ok = 1
        High = 2
    End Enum
    Public Enum CounterStatus
        Other = 0
        ChXYCntOK = 1
        OKCounterNotUsed = 2
    End Enum
    Public Enum PowerStatus
        NOk = 0
        Ok = 1
    End Enum
    Public Enum TighteningStatus
        NOk = 0
        Ok = 1
    End Enum
    Public Enum TorqueUM
        ''' <summary>
        ''' Other is 0, so an unset TorqueUM field reads as Other.
        ''' </summary>
        Other = 0
        Nm = 1
        Ftlb = 2
        Inlb = 3
        Kpm = 4
        Kgfm = 5
        Kgm = 6
    End Enum

End Namespace
