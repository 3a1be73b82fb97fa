Partial Public Class FunzioniPremi
    ''' <summary>Row kinds of vl_fatven_prod.TIPORIGA counted by the premiums (sales rows use TipoRigaCicloAttivo).</summary>
    Public Enum CausaleRiga
        Descrittiva = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Descrittiva
        Articolo = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Articolo
        ContoPatrimoniale = 100
        ContoEconomico = 101
    End Enum
End Class
