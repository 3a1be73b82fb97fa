''' <summary>Base class ReportFileVettori names (Inherits Utility): its Login, Utility and Language stand in ReportFileVettori itself.</summary>
Public MustInherit Class Utility
End Class
