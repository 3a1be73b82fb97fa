' Adds a nested enum whose only member reuses another enum's value.
Partial Public Class FunzioniCespiti
    Public Enum TipoCostoManuale
        ''' <summary>
        ''' Automatico has the same underlying number as the referenced Manuale member.
        ''' </summary>
        Automatico = Manuale.ManualeDaPegaso
    End Enum
End Class
