' Plain value record with two integer keys and two material-or-product, quantity and unit triples.
Namespace ActivityReport
Public Structure MaterialeRapportino
    Dim Chiave As Integer
    Dim ChiaveRapportino As Integer
    Dim MaterialeInserito As String
    Dim QtaInserita As Decimal
    Dim UMInserita As String
    Dim Prodotto As String
    Dim Qta As Decimal
    Dim UM As String
End Structure
End Namespace
