' Returns a file's extension without its leading dot: "report.pdf" gives "pdf".
Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module FileInfoExtensions

  ''' <summary>
  ''' Restituisce Value.Extension TrimStart("."c)
  ''' </summary>
  <Extension()> Public Function Mime(Value As IO.FileInfo) As String
    Return Value.Extension.TrimStart("."c)
  End Function

End Module
End Namespace
