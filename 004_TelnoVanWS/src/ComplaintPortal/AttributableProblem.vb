' Attribution of a problem, with implicit values None=0, Internal=1, Customer=2.
Namespace ComplaintPortal
Public Enum AttributableProblem
    None
    Internal
    Customer
End Enum
End Namespace
