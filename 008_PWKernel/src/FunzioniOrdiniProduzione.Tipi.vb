Partial Public Class FunzioniOrdiniProduzione

    ' Dictionary folder of the production-order application, for Utility.TranslateKey.
    Private ReadOnly Property FnTraduzioni As String
        Get
            Return Login.RootPath & "\PWNET\Applications\GestioneOrdiniProduzione\Dictionary"
        End Get
    End Property

End Class
