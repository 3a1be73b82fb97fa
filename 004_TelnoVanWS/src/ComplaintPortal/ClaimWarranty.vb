' Warranty classification of a claim, with implicit values 0 through 3.
Namespace ComplaintPortal
Public Enum ClaimWarranty
    NotUnderWarranty
    UnderWarrantyBeforeAnalysis
    UnderWarranty
    NotUnderWarrantyExceptSpecial
End Enum
End Namespace
