Partial Public Class AreaTransitoRigheFattura

End Class
