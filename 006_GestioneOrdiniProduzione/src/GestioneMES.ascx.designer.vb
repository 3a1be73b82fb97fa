Partial Public Class GestioneMES
End Class
