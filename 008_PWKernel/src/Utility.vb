''' <summary>Base class of ReportFileVettori, which declares its own Login, Utility and Language.</summary>
Public MustInherit Class Utility
End Class
