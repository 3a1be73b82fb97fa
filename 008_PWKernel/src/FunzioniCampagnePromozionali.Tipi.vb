Partial Public Class FunzioniCampagnePromozionali
    Public Enum TipoPerDettaglioCampagna
        Gadget = 0
    End Enum
End Class
