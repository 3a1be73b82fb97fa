Partial Public Class FunzioniOrdiniAcquisto

    'Flag Si/No scritti come interi (STAMPATO e simili).
    Public Enum SiNoEnum As Integer
        No = 0
        Si = 1
    End Enum

End Class
