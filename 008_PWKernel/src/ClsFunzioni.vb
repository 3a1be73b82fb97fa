' Empty base class of FunzioniOfferteVendita (Inherits ClsFunzioni in FunzioniOfferteVendita.CopiaOfferta.vb).
Public MustInherit Class ClsFunzioni
End Class
