Partial Public Class FunzioniPegasoWeb

  Partial Public Class CalcoloDisponibilita

    Partial Public Class MovimentoDisponibilita

    End Class

    Partial Public Class ListaMovimentiDisponibilita

    End Class

  End Class

End Class
