' Holds Double totals by stage for one Chiave, whose TipoChiave value tells how that Chiave is to
' be read.
Partial Public Class FunzioniCommessa
    Public Structure TotaleCostiPerCommessa
        Public Chiave As Integer
        Public TipoChiave As TipoChiaveTotaleCostiPerCommessa
        Public CodiceCommessa As String
        Public TotaleOrdine As Double
        Public TotaleBollettato As Double
        Public TotaleFatturato As Double
        Public TotaleAcconto As Double
    End Structure
End Class
