' Maps each user type to its one-letter code, I, E or S. Any other value gives an empty string.
Imports System.Runtime.CompilerServices

Namespace Extensions
Public Module TipologiaUtenteExtensions

  <Extension()>
  Public Function ToStrValue(Value As TipologiaUtente) As String
    Select Case Value
      Case TipologiaUtente.Interno : Return "I"
      Case TipologiaUtente.Esterno : Return "E"
      Case TipologiaUtente.Sistema : Return "S"
      Case Else : Return ""
    End Select
  End Function

End Module
End Namespace
