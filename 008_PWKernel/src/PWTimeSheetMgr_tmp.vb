' Two IComparer implementations sort case-insensitively, one descending and one ascending; each
' logs any comparison exception under the login's user and then reports the pair as equal.
Imports System.Collections.Generic
Imports TelnoVan.TelnoVan
Imports System.Xml.XPath
Public Class DESCComparer
  Implements IComparer
  Private Login As StrutturaLogin
  Private Utility As TelnoVan.TelnoVan
  Public Sub New(ByVal LoginValue As StrutturaLogin)
    Login = LoginValue
    Utility = New TelnoVan.TelnoVan(Login)
  End Sub
  Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
    Dim MyCompare As Integer
    Try
      ' Passing y before x reverses the order, so "b" sorts before "a".
      MyCompare = New CaseInsensitiveComparer().Compare(y, x)
    Catch Ex As Exception
      Utility.LogRecord(Ex, Login.Utente)
    End Try
    ' Stays 0 after a logged exception, so the pair counts as equal.
    Return MyCompare
  End Function
End Class
Public Class ASCComparer
  Implements IComparer
  Private Login As StrutturaLogin
  Private Utility As TelnoVan.TelnoVan
  Public Sub New(ByVal LoginValue As StrutturaLogin)
    Login = LoginValue
    Utility = New TelnoVan.TelnoVan(Login)
  End Sub
  Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
    Dim MyCompare As Integer
    Try
      ' Arguments in natural order give an ascending sort.
      MyCompare = New CaseInsensitiveComparer().Compare(x, y)
    Catch Ex As Exception
      Utility.LogRecord(Ex, Login.Utente)
    End Try
    Return MyCompare
  End Function
End Class
