' Complaint lifecycle with explicit codes 0 to 10 plus -1 for NotSet; New is bracketed because it
' is a keyword.
Namespace ComplaintPortal
Public Enum ComplaintState
    NotSet = -1
    [New] = 0
    InCharge = 1
    ToCollect = 2
    WaitingForReturn = 3
    Returned = 4
    WaitingForAnalysis = 5
    Analysis = 6
    ToBeReimbursed = 7
    Closed = 8
    GoodsSentToCustomer = 9
    Refused = 10
End Enum
End Namespace
