' Base class of FunzioniOfferteVendita (Inherits ClsFunzioni in FunzioniOfferteVendita.CopiaOfferta.vb), which uses none of its members.
Public MustInherit Class ClsFunzioni
End Class
